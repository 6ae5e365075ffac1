Option Explicit On
Option Strict On
Imports DevComponents.DotNetBar.Rendering
Imports VIBlend.Utilities


''' <summary>
''' The name the controls use for shared settings. Every member forwards to MyLegacyGlobalApi, so
''' both always agree.
''' </summary>
<CLSCompliant(False)> Public Module MyObjDefinition

	''' <summary>
	''' One shared object for every control. Whichever control was entered last overwrites Oggetto
	''' and OldValue.
	''' </summary>
	Public ReadOnly objActiveControl As clsActiveControl = MyLegacyGlobalApi.objActiveControl
	
	''' <summary>
	''' Forwards to MyLegacyGlobalApi, which stores the value in MyUiScale. Setting it here affects
	''' only widths computed afterwards.
	''' </summary>
	Public Property MyGlobalScreen_Width_FattoreMoltiplicativo() As Double
		Get
			Return MyLegacyGlobalApi.MyGlobalScreen_Width_FattoreMoltiplicativo
		End Get
		Set(ByVal Value As Double)
			MyLegacyGlobalApi.MyGlobalScreen_Width_FattoreMoltiplicativo = Value
		End Set

	End Property

	Public Property MyGlobalScreen_Height_FattoreMoltiplicativo() As Double
		Get
			Return MyLegacyGlobalApi.MyGlobalScreen_Height_FattoreMoltiplicativo
		End Get
		Set(ByVal Value As Double)
			MyLegacyGlobalApi.MyGlobalScreen_Height_FattoreMoltiplicativo = Value
		End Set

	End Property


	''' <summary>
	''' Copied once at module initialisation. The colour is a value type, so later changes at the
	''' source are not reflected here.
	''' </summary>
	Public ReadOnly vTheme As ControlTheme = MyLegacyGlobalApi.vTheme
	Public ReadOnly vRoundedCornersRadius As Integer = MyLegacyGlobalApi.vRoundedCornersRadius
	Public ReadOnly CheckedStandardColor As System.Drawing.Color = MyLegacyGlobalApi.CheckedStandardColor

    Public ReadOnly Property Constants() As ConstantsClass
        Get
            Return MyLegacyGlobalApi.Constants
        End Get
    End Property

    Public ReadOnly Property RendererStyle() As Office2007Renderer
        Get
            Return MyLegacyGlobalApi.RendererStyle
        End Get
    End Property

    Public ReadOnly Property DefaultBackColor() As System.Drawing.Color
        Get
            Return MyLegacyGlobalApi.DefaultBackColor
        End Get
    End Property

    Public Property FontStd() As tFont
        Get
            Return MyLegacyGlobalApi.FontStd
        End Get
        Set(ByVal value As tFont)
            MyLegacyGlobalApi.FontStd = value
        End Set
    End Property

    Public Property HeightStd() As tHeight
        Get
            Return MyLegacyGlobalApi.HeightStd
        End Get
        Set(ByVal value As tHeight)
            MyLegacyGlobalApi.HeightStd = value
        End Set

    End Property

	Public Sub SetBackground(ByVal objControl As System.Windows.Forms.Control)
		MyLegacyGlobalApi.SetBackground(objControl)
	End Sub

End Module
