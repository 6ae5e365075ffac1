' Telerik decimal column with a centered header, right-aligned values and an OriginalWidth that is
' only stored.
Imports Telerik.WinControls.UI
Public Class MyDataGridNumericColumn_New
    Inherits GridViewDecimalColumn
    Private _OriginalWidth As Integer

    Public Sub New()
        HeaderTextAlignment = ContentAlignment.MiddleCenter
        TextAlignment = ContentAlignment.MiddleRight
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
