' Theme and scale values reach the controls through two layers: MyThemeReader forwards to
' MyThemeState, MyTheme and MyThemeMetrics, and MyGlobalApi exposes those values as shared
' members. The active-control record, control theme, corner radius and checked color are read once
' into MyGlobalApi's ReadOnly fields, while renderer, back color, fonts and heights are fetched
' anew on each read. MyGlobalApi's scale factors and constants go straight to MyUiScale instead of
' through MyThemeReader.
Option Explicit On
Option Strict On

Imports DevComponents.DotNetBar.Rendering
Imports VIBlend.Utilities

''' <summary>
''' Each function reads the current value from MyThemeState, MyTheme or MyThemeMetrics on
''' every call; nothing is cached here.
''' </summary>
<CLSCompliant(False)> Public Module MyThemeReader

	Public Function GetGlobalScreenWidthScale() As Double
		' Reads MyThemeState, which is separate from the MyUiScale factors that MyGlobalApi reads
		' and writes.
		Return MyThemeState.screenScaleWidth
	End Function

	Public Function GetGlobalScreenHeightScale() As Double
		Return MyThemeState.screenScaleHeight
	End Function

	Public Function GetRendererStyle() As Office2007Renderer
		Return MyTheme.GetRendererStyle()
	End Function

	Public Function GetDefaultBackColor() As System.Drawing.Color
		Return MyTheme.GetDefaultBackColor()
	End Function

	Public Function GetFontStd() As tFont
		Return MyThemeMetrics.GetFontStd()
	End Function

	Public Function GetHeightStd() As tHeight
		Return MyThemeMetrics.GetHeightStd()
	End Function

	Public Function GetActiveControl() As clsActiveControl
		Return MyTheme.GetActiveControl()
	End Function

	Public Function GetControlTheme() As ControlTheme
		Return MyTheme.GetControlTheme()
	End Function

	Public Function GetRoundedCornersRadius() As Integer
		Return MyTheme.GetRoundedCornersRadius()
	End Function

	Public Function GetCheckedStandardColor() As System.Drawing.Color
		Return MyTheme.GetCheckedStandardColor()
	End Function

End Module

<CLSCompliant(False)> Public Class MyGlobalApi
	''' <summary>
	''' Shared ReadOnly fields are set once, when MyGlobalApi is first used, so every caller gets
	''' the same active-control instance from then on.
	''' </summary>
	Public Shared ReadOnly objActiveControl As clsActiveControl = MyThemeReader.GetActiveControl()
	Public Shared Property MyGlobalScreen_Width_FattoreMoltiplicativo() As Double
		Get

			' Reads and writes go to MyUiScale, so a value set here is what later width
			' calculations in the controls use.
			Return MyUiScale.GlobalScreenWidthFactor
		End Get
		Set(ByVal Value As Double)
			MyUiScale.GlobalScreenWidthFactor = Value
		End Set

	End Property
	Public Shared Property MyGlobalScreen_Height_FattoreMoltiplicativo() As Double
		Get

			Return MyUiScale.GlobalScreenHeightFactor
		End Get
		Set(ByVal Value As Double)
			MyUiScale.GlobalScreenHeightFactor = Value
		End Set

	End Property
	Public Shared ReadOnly vTheme As ControlTheme = MyThemeReader.GetControlTheme()
	Public Shared ReadOnly vRoundedCornersRadius As Integer = MyThemeReader.GetRoundedCornersRadius()
	Public Shared ReadOnly CheckedStandardColor As System.Drawing.Color = MyThemeReader.GetCheckedStandardColor()

	Public Shared ReadOnly Property Constants() As ConstantsClass
		Get
			Return MyUiScale.GlobalConstants
		End Get
	End Property


	''' <summary>
	''' Unlike the fields above, these properties ask MyThemeReader again on every access.
	''' </summary>
	Public Shared ReadOnly Property RendererStyle() As Office2007Renderer
		Get
			Return MyThemeReader.GetRendererStyle()
		End Get
	End Property
	Public Shared ReadOnly Property DefaultBackColor() As System.Drawing.Color
		Get
			Return MyThemeReader.GetDefaultBackColor()
		End Get
	End Property
	Public Shared Property FontStd() As tFont
		Get
			Return MyThemeReader.GetFontStd()
		End Get
		Set(ByVal value As tFont)

		End Set
	End Property
	Public Shared Property HeightStd() As tHeight
		Get
			Return MyThemeReader.GetHeightStd()
		End Get
		Set(ByVal value As tHeight)

		End Set

	End Property

	Public Shared Sub SetBackground(ByVal objControl As System.Windows.Forms.Control)
		' Hands the control to MyUiHelpers.ApplyBackground with no checks here.
		MyUiHelpers.ApplyBackground(objControl)
    End Sub
End Class
