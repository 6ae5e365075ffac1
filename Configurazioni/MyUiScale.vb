' Holds the monitor used for UI scaling and copies its size into the shared width and height
' factors in MyThemeState, measured against a 1024x768 reference. The factor properties read and
' write those same fields, and GlobalConstants returns a new ConstantsClass on each read.
Imports System.Windows.Forms

Public Module MyUiScale

	Private _ActiveMonitor As Screen
	Public Property ActiveMonitor As Screen
		Get
			If _ActiveMonitor Is Nothing Then
				Return Screen.PrimaryScreen
			Else
				Return _ActiveMonitor
			End If
		End Get
		Set(value As Screen)
			_ActiveMonitor = value
			If value IsNot Nothing Then
				' A 1920x1080 monitor gives 1920 / 1024 = 1.875 here and 1080 / 768 = 1.40625
				' below.
				MyThemeState.screenScaleWidth = value.Bounds.Width / 1024
				MyThemeState.screenScaleHeight = value.Bounds.Height / 768
			End If
		End Set
	End Property

	Public Property GlobalScreenWidthFactor As Double
		Get
			Return MyThemeState.screenScaleWidth
		End Get
		Set(value As Double)
			MyThemeState.screenScaleWidth = value
		End Set
	End Property
	Public Property GlobalScreenHeightFactor As Double
		Get
			Return MyThemeState.screenScaleHeight
		End Get
		Set(value As Double)
			MyThemeState.screenScaleHeight = value
		End Set
	End Property
	Public ReadOnly Property GlobalConstants As ConstantsClass
		Get
			Return New ConstantsClass
		End Get
	End Property
End Module
