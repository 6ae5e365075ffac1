' A DotNetBar progress bar created hidden, with the standard label font, button height and shared
' renderer, so callers must make it visible.
Option Explicit On
Option Strict On
Imports DevComponents.DotNetBar.Controls
Public Class MyProgressBar
    Inherits ProgressBarX


    Public Sub New()
        MyBase.New()

        Me.Font = MyObjDefinition.FontStd.Label
        Me.Visible = False
        Me.Height = MyObjDefinition.HeightStd.Button

        Me.RenderMode = DevComponents.DotNetBar.eRenderMode.Custom
        Me.Renderer = MyObjDefinition.RendererStyle

    End Sub
End Class
