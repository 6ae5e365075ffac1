' Telerik image column with a centered header, left-aligned text and images zoomed to fit the
' cell.
Imports Telerik.WinControls.UI
Public Class MyDataGridImageColumn_New
    Inherits GridViewImageColumn

    Public Sub New()
        HeaderTextAlignment = ContentAlignment.MiddleCenter
        TextAlignment = ContentAlignment.MiddleLeft
        ImageLayout = ImageLayout.Zoom
    End Sub

End Class
