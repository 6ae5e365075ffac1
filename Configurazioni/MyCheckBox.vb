' A fixed-size checkbox that paints only a square check glyph and, on each click, reports itself
' and its pre-click state to the shared active-control record. The constructor measures the square
' once, and OnPaint draws the glyph at that size.
Option Strict On
Option Explicit On

Public Class MyCheckBox
	Inherits CheckBox

    '**********************************
    'PROPRIETA' PER IL DOWNLOAD
    '**********************************
	Private MyHeight As Integer

    Private _PosizioneRiga As Integer
    Public Property PosizioneRiga() As Integer
        Get
            Return _PosizioneRiga
        End Get
        Set(ByVal i As Integer)
            _PosizioneRiga = i
        End Set
    End Property
    Private _PosizioneColonna As Integer
    Public Property PosizioneColonna() As Integer
        Get
            Return _PosizioneColonna
        End Get
        Set(ByVal Value As Integer)
            _PosizioneColonna = Value
        End Set
    End Property
    Private _DataField As String
    Public Property DataField() As String
        Get
            Return _DataField
        End Get
        Set(ByVal Value As String)
            _DataField = Value
        End Set
    End Property
    '**********************************
    '**********************************

	Public Sub New()
        MyBase.New()
		Dim lbl As MyLabel
		lbl = New MyLabel
		lbl.Text = "ABC"
		' The height of a new MyLabel sets the side of the square, so the box lines up with labels
		' built the same way.
		MyHeight = lbl.Height

		AutoSize = False
		Font = MyObjDefinition.FontStd.CheckBox
		Width = MyHeight
		Height = MyHeight

	End Sub

	Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
		MyBase.OnPaint(e)

		' Clearing after the base paint erases everything the base drew, text included, so only
		' the glyph drawn below is visible.
		e.Graphics.Clear(BackColor)

		' The glyph sits one pixel down and is MyHeight square, the same size the constructor gave
		' Width and Height.
		Dim r As New Rectangle(New Point(0, 1), New Size(MyHeight, MyHeight))
		System.Windows.Forms.ControlPaint.DrawCheckBox(e.Graphics, r, If(Checked, System.Windows.Forms.ButtonState.Checked, System.Windows.Forms.ButtonState.Normal))

	End Sub

	''' <summary>
	''' There is no guard here: every click overwrites OldValue with "True" or "False". The base
	''' control has already toggled Checked, so the state before the click is its opposite.
	''' </summary>
	Private Sub MyCheckBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
		MyObjDefinition.objActiveControl.Oggetto = Me
		MyObjDefinition.objActiveControl.OldValue = (Not Me.Checked).ToString
	End Sub

End Class
