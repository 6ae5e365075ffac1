' Telerik date column with centered header and cells, showing values as two-digit day, month and
' year (dd/MM/yy), plus an OriginalWidth that is only stored.
Imports Telerik.WinControls.UI
Public Class MyDataGridDateColumn_New
    Inherits GridViewDateTimeColumn
    Private _OriginalWidth As Integer

    Public Sub New()
        HeaderTextAlignment = ContentAlignment.MiddleCenter
        TextAlignment = ContentAlignment.MiddleCenter
        FormatString = "{0:dd/MM/yy}"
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
