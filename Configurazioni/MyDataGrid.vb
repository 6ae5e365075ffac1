' Extends the C1TrueDBGrid with a standard look and with input rules that depend on the class of
' the column under the cursor. Numeric columns filter keys, normalize the decimal separator, and
' clamp or round the value before it is committed. Text columns cap their length. A button click
' toggles a check box, copies and links a file, opens a file or web address, or deletes the row.
' KeyDown runs before KeyPress for the same key and leaves a flag that KeyPress reads to decide
' whether a numeric column takes the character.
Imports System.Globalization
Imports C1.Win.C1TrueDBGrid
Imports FunzioniComuni
Public Class MyDataGrid
    Inherits C1TrueDBGrid
    ''' <summary>
    ''' Checks whether a file of the same name is already in the column's folder before copying into
    ''' it or opening from it.
    ''' </summary>
    Private ReadOnly FunzioniFiles As New GestioneFiles

    Private _PosizioneRiga As Integer
    Private _PosizioneColonna As Integer
    Private _MaxRow As Integer
    Private _VerticalHeading As Boolean = False
    Private _MsgElimina As String

    ''' <summary>
    ''' Set by KeyDown on each key in a numeric column and read by the KeyPress that follows: True
    ''' lets the character through, False drops it.
    ''' </summary>
    Private _AccettaChar As Boolean

    ''' <summary>
    ''' Row height is scaled by the global screen height factor; for example a height of 20 with a
    ''' factor of 1.5 becomes 30.
    ''' </summary>
    Public Sub New()
        Me.Font = FontStd.GridRow
        Me.BorderStyle = BorderStyle.Fixed3D
        Me.AllowSort = False
        Me.RecordSelectors = False
        '--Aumenta Altezza Row
        Me.RowHeight = CType(Me.RowHeight * MyGlobalScreen_Height_FattoreMoltiplicativo, Integer)
        '--NewRow
        Me.AllowAddNew = True
        Me.TabAction = TabActionEnum.GridNavigation
        Me.Styles("EvenRow").BackColor = Color.White
        Me.Styles("OddRow").BackColor = Color.LightCyan
        Me.AlternatingRows = True
    End Sub
    Public Property PosizioneRiga() As Integer
        Get
            Return _PosizioneRiga
        End Get
        Set(ByVal Value As Integer)
            _PosizioneRiga = Value
        End Set
    End Property
    Public Property PosizioneColonna() As Integer
        Get
            Return _PosizioneColonna
        End Get
        Set(ByVal Value As Integer)
            _PosizioneColonna = Value
        End Set
    End Property
    Public Property MaxRow() As Integer
        Get
            Return _MaxRow
        End Get
        Set(ByVal Value As Integer)
            _MaxRow = Value
        End Set
    End Property
    Public Property VerticalHeading() As Boolean
        Get
            Return _VerticalHeading
        End Get
        Set(ByVal Value As Boolean)
            _VerticalHeading = Value
        End Set
    End Property
    Public Property MsgElimina() As String
        Get
            Return _MsgElimina
        End Get
        Set(ByVal Value As String)
            _MsgElimina = Value
        End Set
    End Property

    ''' <summary>
    ''' For a numeric column the flag stays True only for main-row and keypad digits, Backspace,
    ''' Tab, and the minus key when the column allows negatives. Every other key, separators
    ''' included, sets it False; KeyPress handles separators in its own branch without reading the
    ''' flag.
    ''' </summary>
    Private Sub MyDataGrid_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If TypeOf Columns(CType(sender, MyDataGrid).Col) Is MyDataGridNumericColumn Then
            _AccettaChar = True
            Dim myCol As MyDataGridNumericColumn = DirectCast(Columns(CType(sender, MyDataGrid).Col), MyDataGridNumericColumn)
            ' With a negative Minimum the minus key negates the value at once instead of being
            ' typed. With a Minimum of 0 or more it falls through and is refused like any other
            ' non-digit.
            If e.KeyCode = Keys.OemMinus OrElse e.KeyCode = Keys.Subtract Then
                If myCol.Minimum < 0 Then
                    ' A row being added, an empty cell or one holding only a separator has no
                    ' number to negate, so the value starts at 0.
                    If CType(sender, MyDataGrid).AddNewMode = AddNewModeEnum.AddNewCurrent OrElse (myCol.Value).ToString.Trim = "" OrElse Not IsNumeric(myCol.Text.Replace("-", String.Empty)) Then
                        myCol.Value = 0
                    Else
                        ' The sign is stripped before negating and the text is parsed with the
                        ' current culture, so "12,5" becomes -12.5 and "-12,5" also ends as -12.5.
                        myCol.Value = -CDbl(myCol.Text.Replace("-", String.Empty))
                    End If
                    _AccettaChar = True

                    Exit Sub
                End If
            End If
            If (e.KeyCode < Keys.D0 OrElse e.KeyCode > Keys.D9) AndAlso (e.KeyCode < Keys.NumPad0 OrElse e.KeyCode > Keys.NumPad9) AndAlso _
               e.KeyCode <> Keys.Back AndAlso e.KeyCode <> Keys.Tab Then
                _AccettaChar = False
            End If
        End If

    End Sub
    ''' <summary>
    ''' Deletes the current row after a Yes/No question showing MsgElimina, with No as the default
    ''' button, and returns True only when the row was deleted. Nothing is asked while a new row is
    ''' being added, when AllowDelete is False and ForceDelete is not set, or when the grid has no
    ''' rows.
    ''' </summary>
    Public Function DeleteRow(Optional ByVal ForceDelete As Boolean = False) As Boolean
        Dim mReturn As Boolean = False
        If Not Me.AddNewMode = AddNewModeEnum.AddNewCurrent Then
            If Me.AllowDelete OrElse ForceDelete Then
                If Me.RowCount > 0 Then
                    ' The marquee is switched to whole-row highlight while the question is open,
                    ' so the user sees which row would go. It is restored whatever the answer.
                    Dim myMarqueeStyle As MarqueeEnum = Me.MarqueeStyle
                    Me.MarqueeStyle = MarqueeEnum.HighlightRow
                    If MessageBox.Show(MsgElimina, String.Empty, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                        Me.Delete()
                        mReturn = True
                    End If
                    Me.MarqueeStyle = myMarqueeStyle
                End If
            End If
        End If
        Return mReturn
    End Function

    ''' <summary>
    ''' In numeric columns a decimal separator is refused when the column has no decimals or the
    ''' text already has one; otherwise it is turned into the culture's separator. Other characters
    ''' follow the flag left by KeyDown. In text columns the length is capped by MaxLength.
    ''' </summary>
    Private Sub MyDataGrid_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        If TypeOf Columns(CType(sender, MyDataGrid).Col) Is MyDataGridNumericColumn Then
            Dim myCol As MyDataGridNumericColumn = DirectCast(Columns(CType(sender, MyDataGrid).Col), MyDataGridNumericColumn)
            Dim sValue As String = myCol.Text.ToString
            'Controllo separatori decimali
            Select Case e.KeyChar
                Case ","c, "."c
                    If myCol.DecimalPlaces = 0 Then
                        e.KeyChar = String.Empty
                    Else
                        ' One separator per value: after "3,5" a further "," or "." is dropped.
                        If sValue.Contains(",") OrElse sValue.Contains(".") Then
                            e.KeyChar = String.Empty
                        ElseIf CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "," Then
                            If e.KeyChar = "."c Then
                                e.KeyChar = ","c
                            End If
                        Else
                            If e.KeyChar = ","c Then
                                e.KeyChar = "."c
                            End If
                        End If
                    End If
                Case Else
                    If _AccettaChar = False Then
                        e.KeyChar = String.Empty
                        Exit Sub
                    Else
                        ' KeyDown has already made the value negative, so the minus itself is
                        ' dropped.
                        If e.KeyChar = "-"c AndAlso myCol.Text.Length > 0 AndAlso myCol.Text.Substring(0, 1) = "-" Then
                            e.KeyChar = String.Empty
                            Exit Sub
                        End If
                    End If
            End Select

        ElseIf TypeOf Columns(CType(sender, MyDataGrid).Col) Is MyDataGridTextColumn Then
            Dim myCol As MyDataGridTextColumn = DirectCast(Columns(CType(sender, MyDataGrid).Col), MyDataGridTextColumn)
            ' Once the text length reaches MaxLength, further characters are dropped; Backspace,
            ' the other control keys and a character typed over a selection still pass. A
            ' MaxLength of 0 means no limit.
            If myCol.MaxLength > 0 AndAlso myCol.Text.ToString.Length = myCol.MaxLength AndAlso Not Char.IsControl(e.KeyChar) AndAlso CType(sender, MyDataGrid).SelectionLength = 0 Then
                e.KeyChar = String.Empty
                Exit Sub
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs before an edited numeric cell is committed. Non-numeric input becomes Minimum, values
    ''' out of range take the nearest limit, and values in range are rounded to DecimalPlaces. With
    ''' Minimum 0, Maximum 100 and 2 decimals, 150 becomes 100, -3 becomes 0 and 12.347 becomes
    ''' 12.35. Limits never set are both 0, so any number then ends as 0.
    ''' </summary>
    Private Sub MyDataGrid_BeforeColUpdate(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.BeforeColUpdateEventArgs) Handles Me.BeforeColUpdate
        If TypeOf Columns(CType(sender, MyDataGrid).Col) Is MyDataGridNumericColumn Then
            Dim myCol As MyDataGridNumericColumn = DirectCast(Columns(CType(sender, MyDataGrid).Col), MyDataGridNumericColumn)
            If Not IsNumeric(myCol.Value) Then
                myCol.Value = myCol.Minimum
            ElseIf CDbl(myCol.Value) > myCol.Maximum Then
                myCol.Value = myCol.Maximum
            ElseIf CDbl(myCol.Value) < myCol.Minimum Then
                myCol.Value = myCol.Minimum
            Else
                myCol.Value = Math.Round(Convert.ToDouble(myCol.Value), myCol.DecimalPlaces)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Acts on the column under the cursor; only the first matching column type is handled.
    ''' </summary>
    Private Sub MyDataGrid_ButtonClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles Me.ButtonClick
        If TypeOf Columns(CType(sender, MyDataGrid).Col) Is MyDataGridCheckBoxColumn AndAlso Not DirectCast(Columns(CType(sender, MyDataGrid).Col), MyDataGridCheckBoxColumn).Locked Then
            Dim myCol As MyDataGridCheckBoxColumn = DirectCast(Columns(CType(sender, MyDataGrid).Col), MyDataGridCheckBoxColumn)
            ' A string or DBNull value is set to True whatever it holds; a Boolean value is
            ' flipped.
            If TypeOf myCol.Value Is String Then
                myCol.Value = True
            ElseIf myCol.Value Is DBNull.Value Then
                myCol.Value = True
            Else
                If myCol.Value Then
                    myCol.Value = False
                Else
                    If Not myCol.Value Then
                        myCol.Value = True
                    End If
                End If
            End If

        ElseIf TypeOf Me.Columns(Me.Col) Is MyDataGridFileSearchColumn Then
            ' The dialog starts in FilesPath on the file already named in the row. Otherwise it
            ' starts in the folder last picked from, or else at the drive root of FilesPath.
            Dim myFileCol As MyDataGridFileSearchColumn = DirectCast(Me.Columns(Me.Col), MyDataGridFileSearchColumn)
            Dim FileDialog As New OpenFileDialog
            FileDialog.Title = myFileCol.OpenFileDialogTitle
            If myFileCol.MyColFile.Text.Trim.Length > 0 Then
                FileDialog.InitialDirectory = myFileCol.FilesPath
                FileDialog.FileName = myFileCol.MyColFile.Text.Trim
            Else
                If myFileCol.FilesPath_UserLastSelected.Length > 0 Then
                    FileDialog.InitialDirectory = myFileCol.FilesPath_UserLastSelected
                Else
                    FileDialog.InitialDirectory = IO.Path.GetPathRoot(myFileCol.FilesPath)
                End If
                FileDialog.FileName = String.Empty
            End If
            Dim myresult As DialogResult = FileDialog.ShowDialog
            If myresult = Windows.Forms.DialogResult.OK Then
                If FileDialog.FileName.Length <> 0 Then
                    Try
                        Me.Cursor = Cursors.WaitCursor
                        Dim myName As String = IO.Path.GetFileName(FileDialog.FileName)
                        ' The file is copied into FilesPath under its own name unless a file of
                        ' that name is already there; in that case the existing file is kept and
                        ' only referenced. For example C:\Archivio plus offerta.pdf gives
                        ' C:\Archivio\offerta.pdf.
                        If Not FunzioniFiles.File.TestaEsistenza(String.Format("{0}\{1}", myFileCol.FilesPath, myName)) Then
                            IO.File.Copy(FileDialog.FileName, String.Format("{0}\{1}", myFileCol.FilesPath, myName))
                        End If
                        ' Only the bare file name goes into the companion column; the folder is
                        ' taken from FilesPath when the file is opened.
                        myFileCol.MyColFile.Text = myName
                        ' Remembered on the column, so the next search on an empty cell starts
                        ' where this file came from.
                        myFileCol.FilesPath_UserLastSelected = IO.Path.GetDirectoryName(FileDialog.FileName)
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                End If
                ' Also reached after a copy error, since the Catch only shows the message.
                Me.Cursor = Cursors.Default
            End If
            FileDialog.Dispose()
            FileDialog = Nothing
        ElseIf TypeOf Me.Columns(Me.Col) Is MyDataGridFileOpenColumn Then
            Dim myFileCol As MyDataGridFileOpenColumn = DirectCast(Me.Columns(Me.Col), MyDataGridFileOpenColumn)
            ' An empty cell does nothing. A name found in FilesPath is started with FilesPath as
            ' working directory. Otherwise, text beginning with http or www in any letter case is
            ' opened as a web address, but only when GestioneWeb.WebSiteIsAvailable returns True.
            If myFileCol.MyColFile.Text.Trim.Length <> 0 Then
                If FunzioniFiles.File.TestaEsistenza(String.Format("{0}\{1}", myFileCol.FilesPath, myFileCol.MyColFile.Text)) Then
                    Dim myProc As System.Diagnostics.Process = New System.Diagnostics.Process()
                    myProc.StartInfo.WorkingDirectory = myFileCol.FilesPath
                    myProc.StartInfo.FileName = myFileCol.MyColFile.Text
                    myProc.Start()
                Else
                    If myFileCol.MyColFile.Text.ToLower.StartsWith("http") OrElse myFileCol.MyColFile.Text.ToLower.StartsWith("www") Then
                        Dim myWebSite As String = myFileCol.MyColFile.Text
                        Dim GestioneWeb As New GestioneWeb
                        If GestioneWeb.WebSiteIsAvailable Then
                            System.Diagnostics.Process.Start(myWebSite)
                        End If
                    End If
                End If
            End If
        ElseIf TypeOf Columns(CType(sender, MyDataGrid).Col) Is MyDataGridDeleteRowColumn Then
            ' Not forced, so AllowDelete must be True for the row to be removed.
            DeleteRow()
        End If
    End Sub

End Class

''' <summary>
''' Carries the settings of a text column. Of its own members the grid reads MaxLength while typing
''' and Locked for check box columns; the others are only stored.
''' </summary>
Public Class MyDataGridTextColumn
    Inherits C1.Win.C1TrueDBGrid.C1DataColumn
    Public OriginalWidth As Integer
    Public Enum valAllineamento
        Sinistra
        Centro
        Destra
    End Enum

    Private _IndiceDescrizione As Integer
    Private _MaxLength As Integer
    ''' <summary>
    ''' When True, ButtonClick leaves a check box column's value unchanged.
    ''' </summary>
    Private _Locked As Boolean
    Private _ButtonStyle As Boolean
    Private _Width As Integer
    Private _Split As Integer = 0
    Private _Allineamento As valAllineamento
    Private _Visibile As Boolean = True

    Public Property IndiceDescrizione() As Integer
        Get
            Return _IndiceDescrizione
        End Get
        Set(ByVal Value As Integer)
            _IndiceDescrizione = Value
        End Set
    End Property
    Public Property MaxLength() As Integer
        Get
            Return _MaxLength
        End Get
        Set(ByVal Value As Integer)
            _MaxLength = Value
        End Set
    End Property
    Public Property Locked() As Boolean
        Get
            Return _Locked
        End Get
        Set(ByVal Value As Boolean)
            _Locked = Value
        End Set
    End Property
    Public Property ButtonStyle() As Boolean
        Get
            Return _ButtonStyle
        End Get
        Set(ByVal Value As Boolean)
            _ButtonStyle = Value
        End Set
    End Property
    Public Property Width() As Integer
        Get
            Return _Width
        End Get
        Set(ByVal Value As Integer)
            _Width = Value
        End Set
    End Property
    Public Property Split() As Integer
        Get
            Return _Split
        End Get
        Set(ByVal Value As Integer)
            _Split = Value
        End Set
    End Property
    Public Property Allineamento() As valAllineamento
        Get
            Return _Allineamento
        End Get
        Set(ByVal Value As valAllineamento)
            _Allineamento = Value
        End Set
    End Property
    Public Property Visibile() As Boolean
        Get
            Return _Visibile
        End Get
        Set(ByVal Value As Boolean)
            _Visibile = Value
        End Set
    End Property

End Class

''' <summary>
''' Adds the range and decimal count used by KeyDown, KeyPress and BeforeColUpdate. All three start
''' at 0, and the column is right-aligned.
''' </summary>
Public Class MyDataGridNumericColumn
    Inherits MyDataGridTextColumn

    Private m_Maximum As Double
    Private m_Minimum As Double
    Private m_DecimalPlaces As Integer

    Public Sub New()
        Me.Allineamento = MyDataGridTextColumn.valAllineamento.Destra
    End Sub

    ''' <summary>
    ''' A zero Max or Min leaves that limit as it was, so 0 cannot be set here, and the Integer
    ''' parameters allow only whole-number limits; Decimali is always applied. For example,
    ''' Definisci_Limiti(100, 0, 2) sets Maximum 100, keeps Minimum and sets 2 decimals.
    ''' </summary>
    Public Sub Definisci_Limiti(Optional ByVal Max As Integer = 0, Optional ByVal Min As Integer = 0, Optional ByVal Decimali As Integer = 0)
        If Max <> 0 Then
            Me.Maximum = Max
        End If
        If Min <> 0 Then
            Me.Minimum = Min
        End If
        Me.DecimalPlaces = Decimali
    End Sub
    Public Property Maximum() As Double
        Get
            Return m_Maximum
        End Get
        Set(ByVal Value As Double)
            If Value <> m_Maximum Then
                m_Maximum = Value
            End If
        End Set
    End Property
    Public Property Minimum() As Double
        Get
            Return m_Minimum
        End Get
        Set(ByVal Value As Double)
            If Value <> m_Minimum Then
                m_Minimum = Value
            End If
        End Set
    End Property
    Public Property DecimalPlaces() As Integer
        Get
            Return m_DecimalPlaces
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_DecimalPlaces Then
                m_DecimalPlaces = Value
            End If
        End Set
    End Property

End Class

''' <summary>
''' Centered, with ButtonStyle True and ValueItems.Translate on, so the stored value is shown
''' through the column's value items; ButtonClick toggles it.
''' </summary>
Public Class MyDataGridCheckBoxColumn
    Inherits MyDataGridTextColumn

    Public Sub New()
        MyBase.New()
        Me.Allineamento = MyDataGridTextColumn.valAllineamento.Centro
        Me.ButtonStyle = True
        Me.ValueItems.Translate = True
    End Sub

End Class
