' Telerik text column with a centered header, left-aligned text and an OriginalWidth that is only
' stored.
Imports Telerik.WinControls.UI
Public Class MyDataGridTextColumn_New
    Inherits GridViewTextBoxColumn
    Private _OriginalWidth As Integer

    Public Sub New()
        HeaderTextAlignment = ContentAlignment.MiddleCenter
        TextAlignment = ContentAlignment.MiddleLeft
    End Sub
    Public Property OriginalWidth() As Integer
        Get
            Return _OriginalWidth
        End Get
        Set(ByVal Value As Integer)
            _OriginalWidth = Value
        End Set
    End Property

End Class
