' Stand-in for the DevComponents DotNetBar enums and renderer types used by the project.
Namespace DevComponents.DotNetBar
    Public Enum eStyleTextAlignment
        Near
        Center
        Far
    End Enum

    Public Enum eStyleBorderType
        None
        Solid
    End Enum

    Public Enum eCornerType
        Rounded
    End Enum

    Public Enum eRenderMode
        Custom
    End Enum
End Namespace

Namespace DevComponents.DotNetBar.Rendering
    ''' <summary>Renderer assigned to ButtonX/ProgressBarX; the stand-ins paint as plain WinForms.</summary>
    Public MustInherit Class BaseRenderer
    End Class

    Public Class Office2007Renderer
        Inherits BaseRenderer
    End Class
End Namespace
