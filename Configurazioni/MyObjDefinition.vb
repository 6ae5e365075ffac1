' Module giving the controls one place for shared settings: scale factors, fonts, heights, theme
' values, the active-control record and a background helper, all taken from MyGlobalApi.
' Properties ask MyGlobalApi on each access, while the ReadOnly fields hold what MyGlobalApi had
' when this module was first used.
Option Explicit On
Option Strict On
Imports DevComponents.DotNetBar.Rendering
Imports VIBlend.Utilities


''' <summary>
''' The name the controls use for shared settings. Every member forwards to MyGlobalApi, so
''' both always agree.
''' </summary>
<CLSCompliant(False)> Public Module MyObjDefinition

	''' <summary>
	''' The controls set Oggetto and OldValue on this instance, so they all share one record of
	''' which control is active and its value before editing.
	''' </summary>
	Public ReadOnly objActiveControl As clsActiveControl = MyGlobalApi.objActiveControl
	
	''' <summary>
	''' Forwards to MyGlobalApi, which stores the value in MyUiScale. Setting it here affects
	''' only widths computed afterwards.
	''' </summary>
	Public Property MyGlobalScreen_Width_FattoreMoltiplicativo() As Double
		Get
			Return MyGlobalApi.MyGlobalScreen_Width_FattoreMoltiplicativo
		End Get
		Set(ByVal Value As Double)
			MyGlobalApi.MyGlobalScreen_Width_FattoreMoltiplicativo = Value
		End Set

	End Property

	Public Property MyGlobalScreen_Height_FattoreMoltiplicativo() As Double
		Get
			Return MyGlobalApi.MyGlobalScreen_Height_FattoreMoltiplicativo
		End Get
		Set(ByVal Value As Double)
			MyGlobalApi.MyGlobalScreen_Height_FattoreMoltiplicativo = Value
		End Set

	End Property


	''' <summary>
	''' These three values are copied once, when the module initializes.
	''' </summary>
	Public ReadOnly vTheme As ControlTheme = MyGlobalApi.vTheme
	Public ReadOnly vRoundedCornersRadius As Integer = MyGlobalApi.vRoundedCornersRadius
	Public ReadOnly CheckedStandardColor As System.Drawing.Color = MyGlobalApi.CheckedStandardColor

    Public ReadOnly Property Constants() As ConstantsClass
        Get
            Return MyGlobalApi.Constants
        End Get
    End Property

    Public ReadOnly Property RendererStyle() As Office2007Renderer
        Get
            Return MyGlobalApi.RendererStyle
        End Get
    End Property

    Public ReadOnly Property DefaultBackColor() As System.Drawing.Color
        Get
            Return MyGlobalApi.DefaultBackColor
        End Get
    End Property

    Public Property FontStd() As tFont
        Get
            Return MyGlobalApi.FontStd
        End Get
        Set(ByVal value As tFont)
            MyGlobalApi.FontStd = value
        End Set
    End Property

    Public Property HeightStd() As tHeight
        Get
            Return MyGlobalApi.HeightStd
        End Get
        Set(ByVal value As tHeight)
            MyGlobalApi.HeightStd = value
        End Set

    End Property

	''' <summary>
	''' Passes the control to MyGlobalApi, which hands it to MyUiHelpers.ApplyBackground.
	''' </summary>
	Public Sub SetBackground(ByVal objControl As System.Windows.Forms.Control)
		MyGlobalApi.SetBackground(objControl)
	End Sub

End Module
