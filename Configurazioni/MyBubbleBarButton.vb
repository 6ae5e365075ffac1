''' <summary>
''' Command bar button subclass that adds nothing beyond the base constructor.
''' </summary>
Public Class MyBubbleBarButton
    Inherits Telerik.WinControls.UI.CommandBarButton

    Public Sub New()
        MyBase.New()
    End Sub

End Class
