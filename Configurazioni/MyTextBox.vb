' A Telerik text box whose font and width scale by a Resizing factor given at construction, with
' fixed colors, padding and the standard height. Resizing is stored so Definisci_MaxLenght can
' size the width by the same factor as the font. Click and GotFocus both run one routine that
' records the control and its text in the shared active-control record and selects all text, but
' only on first activation.
Option Strict On
Option Explicit On
Imports Telerik.WinControls.UI


Public Class MyTextBox
    Inherits Telerik.WinControls.UI.RadTextBox


    '**********************************
    'PROPRIETA' PER IL DOWNLOAD
    '**********************************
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

    Private _OriginalFont As Font
    Public Property OriginalFont() As Font
        Get
            Return _OriginalFont
        End Get
        Set(ByVal Value As Font)
            _OriginalFont = Value
        End Set
    End Property
    Private _Resizing As Double
    Public Property Resizing() As Double
        Get
            Return _Resizing
        End Get
        Set(ByVal Value As Double)
            _Resizing = Value
        End Set
    End Property

    Private _lblControlReference As MyLabel
    Public Property lblControlReference() As MyLabel
        Get
            Return _lblControlReference
        End Get
        Set(ByVal value As MyLabel)
            _lblControlReference = value
        End Set
    End Property

    '**********************************
    '**********************************

    Public Sub New(Optional ByVal Resizing As Double = 1)
        MyBase.New()

        AutoSize = False
        ' Font size is the standard size times Resizing, rounded by CInt: 10 with 0.85 gives 8.5,
        ' which CInt rounds to the even 8.
        Font = New Font(MyObjDefinition.FontStd.TextBox.Name, CInt(MyObjDefinition.FontStd.TextBox.Size * Resizing), FontStyle.Regular, GraphicsUnit.Point)
        Me.OriginalFont = Me.Font
        Me.Resizing = Resizing
        Height = MyObjDefinition.HeightStd.TextBox
        BackColor = Color.FromArgb(255, 255, 255)
        ForeColor = Color.FromArgb(31, 41, 55)
        Cursor = Cursors.IBeam
        ' The same padding goes on both the control and its inner text element.
        MyBase.Padding = New System.Windows.Forms.Padding(8, 4, 8, 4)
        MyBase.TextBoxElement.Padding = New System.Windows.Forms.Padding(8, 4, 8, 4)


    End Sub
    ''' <summary>
    ''' Width is 8 pixels per character times Resizing and the screen width factor, clamped between
    ''' 30 and 750 times that same product; zero or negative changes nothing. With both factors 1:
    ''' 10 gives 80, 3 gives 24 raised to 30, 100 gives 800 cut to 750.
    ''' </summary>
    Sub Definisci_MaxLenght(Optional ByVal MaxLenght As Integer = 0)

        If MaxLenght > 0 Then
            MaxLength = MaxLenght
            Width = CInt(MaxLenght * 8 * Resizing * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            If Width < CInt(30 * Resizing * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo) Then
                Width = CInt(30 * Resizing * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            ElseIf Width > CInt(750 * Resizing * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo) Then
                Width = CInt(750 * Resizing * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            End If
        End If

    End Sub

    Private Sub MyTextBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        MyGotFocus()
    End Sub
    Private Sub MyTextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        MyGotFocus()
    End Sub
    Private Sub MyGotFocus()
        If MyObjDefinition.objActiveControl.Oggetto IsNot Me Then
            MyObjDefinition.objActiveControl.Oggetto = Me
            MyObjDefinition.objActiveControl.OldValue = Me.Text
            ' Selecting all the text on first activation means typing replaces the value; a click
            ' after focus does not redo it, because the guard is false by then.
            SelectAll()
        End If
    End Sub

End Class
