' Stand-in for VIBlend WinForms: ControlTheme/VIBLEND_THEME and the vButton/vRadioButton controls, on WinForms.
Namespace VIBlend.Utilities
    Public Enum VIBLEND_THEME
        METROBLUE
    End Enum

    ''' <summary>A named theme; the stand-in controls keep it without repainting from it.</summary>
    Public Class ControlTheme
        Public ReadOnly Property StyleKey As VIBLEND_THEME

        Private Sub New(StyleKey As VIBLEND_THEME)
            Me.StyleKey = StyleKey
        End Sub

        Public Shared Function GetDefaultTheme(StyleKey As VIBLEND_THEME) As ControlTheme
            Return New ControlTheme(StyleKey)
        End Function
    End Class
End Namespace

Namespace VIBlend.WinForms.Controls
    Public Class vButton
        Inherits Button

        Public Property Theme As VIBlend.Utilities.ControlTheme
        Public Property TextWrap As Boolean
        Public Property RoundedCornersRadius As Integer
    End Class

    Public Class vRadioButton
        Inherits RadioButton

        Public Property Theme As VIBlend.Utilities.ControlTheme
        Public Property UseThemeCheckMarkColors As Boolean
        Public Property CheckMarkColor As Color
    End Class
End Namespace
