' Stand-in for DevComponents DotNetBar BubbleBar, SuperTabControlPanel and ProgressBarX.
Imports DevComponents.DotNetBar.Rendering

Namespace DevComponents.DotNetBar
    Public Class BubbleBar
        Inherits Control

        Public Property TooltipFont As Font
        ''' <summary>
        ''' Only stored here; DotNetBar's BubbleBar sizes its buttons' images by these.
        ''' </summary>
        Public Property ImageSizeNormal As Size
        Public Property ImageSizeLarge As Size
    End Class

    Public Class SuperTabControlPanel
        Inherits Control
    End Class
End Namespace

Namespace DevComponents.DotNetBar.Controls
    ''' <summary>A WinForms ProgressBar whose Value is clamped into Minimum..Maximum.</summary>
    Public Class ProgressBarX
        Inherits ProgressBar

        Public Property RenderMode As eRenderMode
        Public Property Renderer As BaseRenderer

        Public Shadows Property Value As Integer
            Get
                Return MyBase.Value
            End Get
            Set(NewValue As Integer)
                MyBase.Value = Math.Max(Minimum, Math.Min(Maximum, NewValue))
            End Set
        End Property
    End Class
End Namespace
