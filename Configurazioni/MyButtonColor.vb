' Sets up a DotNetBar color picker button with the standard font and height, a green
' custom-rendered face, and a width tied to the active monitor.
Option Explicit On
Option Strict On
Public Class MyButtonColor
    Inherits DevComponents.DotNetBar.ColorPickerButton


    Public Sub New()
        MyBase.New()

        Me.Font = MyObjDefinition.FontStd.Button
        Me.Height = MyObjDefinition.HeightStd.Button
        Me.Cursor = Cursors.Hand
        ' The width is 8% of the monitor width, so 1920 pixels gives CInt(153.6) = 154.
        Me.Width = CInt(MyUiScale.ActiveMonitor.Bounds.Width * 0.08)

        Me.AutoExpandOnClick = True
        Me.RenderMode = DevComponents.DotNetBar.eRenderMode.Custom

        Me.BackColor = Color.Green
        Me.ForeColor = Color.White
        Me.ColorScheme.CustomizeBackground = Color.Green
    End Sub

    Public Property PosizioneRiga As Integer
    Public Property PosizioneColonna As Integer

End Class
