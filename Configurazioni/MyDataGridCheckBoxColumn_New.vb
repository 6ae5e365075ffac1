' Telerik check box column whose header and cells are centered.
Imports Telerik.WinControls.UI
Public Class MyDataGridCheckBoxColumn_New
    Inherits GridViewCheckBoxColumn

    Public Sub New()
        HeaderTextAlignment = ContentAlignment.MiddleCenter
        TextAlignment = ContentAlignment.MiddleCenter
    End Sub

End Class
