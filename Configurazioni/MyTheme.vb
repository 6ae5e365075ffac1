Imports DevComponents.DotNetBar.Rendering

''' <summary>
''' Entry pubblica per recuperare dati di massima del tema
''' </summary>
<CLSCompliant(False)>
Public Module MyTheme
    ''' <summary>
    ''' Restituisce la percentuale del parametro di scala AUTOMATICO di ingrandimento/ridimensionamento nella orizzontale
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetScreenWidthScale() As Double
        ' Returns the current field value. It is 1 until something assigns a screen scale.
        Return MyThemeState.screenScaleWidth
    End Function

    ''' <summary>
    ''' Restituisce la percentuale del parametro di scala AUTOMATICO di ingrandimento/ridimensionamento nella verticale
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetScreenHeightScale() As Double
        Return MyThemeState.screenScaleHeight
    End Function

    ''' <summary>
    ''' Every call returns the same shared renderer, so changing its settings affects every user.
    ''' </summary>
    Public Function GetRendererStyle() As DevComponents.DotNetBar.Rendering.Office2007Renderer
        Return MyThemeState.ThemeRendererStyle
    End Function

    Public Function GetDefaultBackColor() As System.Drawing.Color
        Return MyThemeState.ThemeDefaultBackColor
    End Function

    Public Function GetActiveControl() As clsActiveControl
        ' The remaining getters only pass MyUiHelpers members through, read at the time of the
        ' call.
        Return MyUiHelpers.uiObjActiveControl
    End Function

    Public Function GetControlTheme() As VIBlend.Utilities.ControlTheme
        Return MyUiHelpers.uiTheme
    End Function

    Public Function GetRoundedCornersRadius() As Int32
        Return MyUiHelpers.uiRoundedCornersRadius
    End Function

    Public Function GetCheckedStandardColor() As System.Drawing.Color
        Return MyUiHelpers.uiCheckedStandardColor
    End Function
End Module
