' Two drop-down controls built on Telerik list types, each scaling its font by a Resizing factor,
' taking the standard height, and offering width sizing from a character count. Both feed the
' shared active-control record: Click and GotFocus run the same routine, which records the control
' and its text only when it is not already the active one. The position, message-index,
' label-reference, default-value and data-field properties are plain storage for callers. The
' partial-search variant also sets up its embedded grid so that the caller must supply the
' columns.
Option Strict On
Option Explicit On
Imports Telerik.WinControls.UI

Public Class MyComboBox
	Inherits Telerik.WinControls.UI.RadDropDownList

    '**********************************
    'PROPRIETA' PER IL DOWNLOAD
    '**********************************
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
    Private _lblControlReference As MyLabel
    Public Property lblControlReference() As MyLabel
        Get
            Return _lblControlReference
        End Get
        Set(ByVal value As MyLabel)
            _lblControlReference = value
        End Set
    End Property

    Private _DefaultValue As String
	Public Property DefaultValue() As String
		Get
			Return _DefaultValue
		End Get
        Set(ByVal Value As String)
			_DefaultValue = Value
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

    Public Sub New(Optional ByVal Resizing As Double = 1)
        MyBase.New()
        DefaultValue = String.Empty
        AutoSize = False
        ' The font size is the standard size times Resizing, rounded by CInt to a whole point: a
        ' 9-point standard with Resizing 1.25 gives 11.25, stored as 11.
        Font = New Font(MyObjDefinition.FontStd.ComboBox.Name, CInt(MyObjDefinition.FontStd.ComboBox.Size * Resizing), FontStyle.Regular, GraphicsUnit.Point)
        ' The list and drop-down elements are given the same scaled font so the open list matches
        ' the edit text.
        Me.ListElement.Font = Me.Font
        Me.DropDownListElement.Font = Me.Font
        ' Keeps a reference to the font built here, the same object the list elements now share.
        OriginalFont = Me.Font
        Height = MyObjDefinition.HeightStd.ComboBox
        Cursor = Cursors.Hand
        BackColor = Color.FromArgb(255, 255, 255)
        ForeColor = Color.FromArgb(31, 41, 55)

        ' Typing suggests and completes matching items; the mouse wheel is disabled so scrolling
        ' over the control cannot change the selection.
        AutoCompleteMode = AutoCompleteMode.SuggestAppend
        EnableMouseWheel = False
        ListElement.KeyboardSearchResetInterval = 5000



    End Sub
	''' <summary>
	''' Width is 8 pixels per character times the screen width factor, clamped between 90 and 350
	''' times that factor; zero or negative leaves both MaxLength and Width unchanged. With factor
	''' 1: 20 gives 160, 5 gives 40 raised to 90, 50 gives 400 cut to 350.
	''' </summary>
	Sub Definisci_MaxLenght(Optional ByVal MaxLenght As Integer = 0)
		If MaxLenght > 0 Then
			MaxLength = MaxLenght
			Width = CInt(MaxLenght * 8 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
			If Width < CInt(90 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo) Then
				Width = CInt(90 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
			ElseIf Width > CInt(350 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo) Then
				Width = CInt(350 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
			End If
		End If
	End Sub

	Private Sub MyComboBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
		MyGotFocus()
	End Sub
	Private Sub MyComboBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.GotFocus
		MyGotFocus()
	End Sub
	Private Sub MyGotFocus()
		' The identity check lets a Click that follows GotFocus pass without overwriting OldValue,
		' so OldValue keeps the text from when the control first became active.
		If MyObjDefinition.objActiveControl.Oggetto IsNot Me Then
			MyObjDefinition.objActiveControl.Oggetto = Me
			MyObjDefinition.objActiveControl.OldValue = Me.Text
		End If
	End Sub

End Class

Public Class MyComboBoxPartialSearch
    Inherits Telerik.WinControls.UI.RadMultiColumnComboBox

    ''' <summary>
    ''' Same width rule as MyComboBox, but here only Width is set; MaxLength is left alone.
    ''' </summary>
    Sub Definisci_MaxLenght(Optional ByVal MaxLenght As Integer = 0)
        If MaxLenght > 0 Then
            Width = CInt(MaxLenght * 8 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            If Width < CInt(90 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo) Then
                Width = CInt(90 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            ElseIf Width > CInt(350 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo) Then
                Width = CInt(350 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            End If
        End If
    End Sub

#Region "Proprieta DOWNLOAD"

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
    Private _lblControlReference As MyLabel
    Public Property lblControlReference() As MyLabel
        Get
            Return _lblControlReference
        End Get
        Set(ByVal value As MyLabel)
            _lblControlReference = value
        End Set
    End Property

    Private _DefaultValue As String
    Public Property DefaultValue() As String
        Get
            Return _DefaultValue
        End Get
        Set(ByVal Value As String)
            _DefaultValue = Value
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

#End Region

    Public Sub New(Optional ByVal Resizing As Double = 1)
        MyBase.New()
        DefaultValue = String.Empty
        AutoSize = False
        ' Same scaling as MyComboBox, but no list element is given the font here.
        Font = New Font(MyObjDefinition.FontStd.ComboBox.Name, CInt(MyObjDefinition.FontStd.ComboBox.Size * Resizing), FontStyle.Regular, GraphicsUnit.Point)
        OriginalFont = Font
        Height = MyObjDefinition.HeightStd.ComboBox
        Cursor = Cursors.Hand
        AutoCompleteMode = AutoCompleteMode.SuggestAppend
        ' The drop-down is sized to fit its columns; the editor grid then refuses new rows, cell
        ' menus and the column chooser, and creates no columns from the data source, so callers
        ' must define them.
        AutoSizeDropDownToBestFit = True
        EditorControl.MasterTemplate.AllowAddNewRow = False
        EditorControl.MasterTemplate.AllowCellContextMenu = False
        EditorControl.MasterTemplate.AllowColumnChooser = False
        EditorControl.MasterTemplate.AutoGenerateColumns = False
        ResumeLayout()

    End Sub

    Private Sub MyComboBox_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        MyGotFocus()
    End Sub
    Private Sub MyComboBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.GotFocus
        MyGotFocus()
    End Sub
    ''' <summary>
    ''' Same guard as MyComboBox: OldValue holds the text from the moment the control first becomes
    ''' active.
    ''' </summary>
    Private Sub MyGotFocus()
        If MyObjDefinition.objActiveControl.Oggetto IsNot Me Then
            MyObjDefinition.objActiveControl.Oggetto = Me
            MyObjDefinition.objActiveControl.OldValue = Me.Text
        End If
    End Sub

End Class
