' Stand-in for DevComponents DotNetBar ButtonX and ColorPickerButton: WinForms buttons.
Imports DevComponents.DotNetBar.Rendering

Namespace DevComponents.DotNetBar
    Public Class ButtonX
        Inherits Button

        Public Property RenderMode As eRenderMode
        Public Property Renderer As BaseRenderer
    End Class

    ''' <summary>Colours of a ColorPickerButton.</summary>
    Public Class ColorScheme
        Public Property CustomizeBackground As Color
    End Class

    ''' <summary>
    ''' A button showing its colour as BackColor; with AutoExpandOnClick a click opens a ColorDialog
    ''' and the chosen colour becomes BackColor (text turns black or white to stay readable).
    ''' </summary>
    Public Class ColorPickerButton
        Inherits Button

        Public Property AutoExpandOnClick As Boolean
        Public Property RenderMode As eRenderMode
        Public ReadOnly Property ColorScheme As New ColorScheme()

        Protected Overrides Sub OnClick(e As EventArgs)
            MyBase.OnClick(e)
            If Not AutoExpandOnClick Then Return
            Using Dialog As New ColorDialog()
                Dialog.Color = BackColor
                If Dialog.ShowDialog(FindForm()) <> DialogResult.OK Then Return
                BackColor = Dialog.Color
                ColorScheme.CustomizeBackground = Dialog.Color
                ForeColor = If(Dialog.Color.GetBrightness() > 0.6F, Color.Black, Color.White)
            End Using
        End Sub
    End Class
End Namespace
