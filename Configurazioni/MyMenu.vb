' A menu strip, a split button and a plain button that all take the standard menu font; the two
' buttons center their text and carry a description index for callers. Clicking the split button
' opens its drop-down.
Option Strict On
Option Explicit On

Public Class MyMenu
	Inherits ToolStrip

	Public Sub New()
        MyBase.New()
        Font = MyObjDefinition.FontStd.Menu
		Cursor = Cursors.Hand
	End Sub

End Class

Public Class MyMenuSubMenu
	Inherits System.Windows.Forms.ToolStripSplitButton

	Public Sub New()
        MyBase.New()
        Font = MyObjDefinition.FontStd.Menu
		TextAlign = ContentAlignment.MiddleCenter
	End Sub

	Private _IndiceDescrizione As Integer
	Public Property IndiceDescrizione() As Integer
		Get
			Return _IndiceDescrizione
		End Get
		Set(ByVal Value As Integer)
			_IndiceDescrizione = Value
		End Set
	End Property

	Private Sub MyMenuSubMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
		' The handler is attached to Me, so sender is this button; a click on the main part opens
		' the drop-down just as the arrow does.
		CType(sender, ToolStripSplitButton).ShowDropDown()
	End Sub

End Class

Public Class MyMenuItem
	Inherits System.Windows.Forms.ToolStripButton

	Private _IndiceDescrizione As Integer
	Public Property IndiceDescrizione() As Integer
		Get
			Return _IndiceDescrizione
		End Get
		Set(ByVal Value As Integer)
			_IndiceDescrizione = Value
		End Set
	End Property


	Public Sub New()
        MyBase.New()
        Font = MyObjDefinition.FontStd.Menu
		TextAlign = ContentAlignment.MiddleCenter
	End Sub
End Class
