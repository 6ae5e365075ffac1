' Builds a DotNetBar ButtonX with the standard font, a height multiplied by Resizing, and the
' shared custom renderer. The other properties only carry layout positions and a text-box
' reference for callers.
Option Explicit On
Option Strict On
Imports DevComponents.DotNetBar
Public Class MyButtonNew
    Inherits DevComponents.DotNetBar.ButtonX


    Public Sub New(Optional ByVal Resizing As Double = 1)
        MyBase.New()
        Me.AutoSize = True
        Me.Font = MyObjDefinition.FontStd.Button
        Me.Height = CInt(MyObjDefinition.HeightStd.Button * Resizing)
        Me.Cursor = Cursors.Hand

        Me.RenderMode = eRenderMode.Custom
        Me.Renderer = MyObjDefinition.RendererStyle

    End Sub

    Public Property IndiceDescrizione As Integer

    Public Property PosizioneRiga As Integer
    Public Property PosizioneColonna As Integer

    Public Property txtControlReference As MyTextBox

End Class
