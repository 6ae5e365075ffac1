' A short-format date picker that joins the shared focus tracking and exposes fixed format and
' empty-value strings. Click and GotFocus both record the control and its text once per
' activation, and ValueChanged sets its custom format string.
Option Strict On
Option Explicit On

Public Class MyDateBox
    Inherits Windows.Forms.DateTimePicker

#Region "Proprieta DOWNLOAD"
    Private _DataField As String
    Public Property DataField() As String
        Get
            Return _DataField
        End Get
        Set(ByVal Value As String)
            _DataField = Value
        End Set
    End Property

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

    Private _IndiceMsg As Integer
    Public Property IndiceMsg() As Integer
        Get
            Return _IndiceMsg
        End Get
        Set(ByVal Value As Integer)
            _IndiceMsg = Value
        End Set
    End Property

    Public ReadOnly Property DateTimeFormat() As String
        Get
            ' Note the double space between date and time in this pattern.
            Return "dd/MM/yyyy  HH:mm"
        End Get
    End Property
    Public ReadOnly Property NoDataValue() As String
        Get
            ' The display text that ValueChanged compares against to tell an empty date apart.
            Return " - "
        End Get
    End Property


#End Region


    Public Sub New()
        MyBase.New()

        AutoSize = False
        Font = MyObjDefinition.FontStd.TextBox
        BackColor = Color.White
        Cursor = Cursors.Hand

        CalendarFont = MyObjDefinition.FontStd.TextBox
        Format = DateTimePickerFormat.Short
        ' Width is 90 scaled by the screen width factor, e.g. a factor of 1.5 gives 135.
        Width = CInt(90 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)

    End Sub

    Private Sub MyDateBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        MyGotFocus()
    End Sub
    Private Sub MyDateBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        MyGotFocus()
    End Sub
    Private Sub MyGotFocus()
        ' The identity check keeps OldValue from being overwritten when Click follows GotFocus.
        If MyObjDefinition.objActiveControl.Oggetto IsNot Me Then
            MyObjDefinition.objActiveControl.Oggetto = Me
            MyObjDefinition.objActiveControl.OldValue = Me.Text
        End If
    End Sub

    Private Sub MyDateBox_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ValueChanged
        ' With OrElse, CustomFormat is set unless the text equals NoDataValue and the value equals
        ' Date.MinValue at the same time; the pattern set has no time part, unlike DateTimeFormat.
        If Me.Text <> NoDataValue OrElse Me.Value <> Date.MinValue Then
            Me.CustomFormat = "dd/MM/yyyy"
        End If

    End Sub


End Class
