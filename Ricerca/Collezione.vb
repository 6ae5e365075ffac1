' Shows the caller-supplied dtCollezioni table in a grid and lets the user pick a row, with
' incremental search on whichever column the view is sorted by. A DataView feeds both the grid and
' an off-screen combo box, and the combo's FindString does the searching. Focus on the grid or
' text box is handed to the hidden combo, whose key events are forwarded to the text box handlers:
' KeyDown sets two flags and the search prefix, and KeyPress then uses them. Each combo selection
' moves the grid row and records oldRowSelected, which OK uses to fetch the row. The caller reads
' bSeleziona and RowCollezione as the result: a row for OK, Nothing for New.
Imports System.ComponentModel
Imports Configurazioni
Imports Configurazioni.ConfigurazioniSoftware
Imports FunzioniComuni
Imports C1.Win.C1TrueDBGrid
Imports DevComponents.DotNetBar
Imports Telerik.WinControls.UI
Imports Telerik.WinControls
Imports Telerik.WinControls.UI.Data
Imports System.Data


Public Class Collezione

    Inherits MyForm

    Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
    ''' <summary>
    ''' Search prefix built in txtRicerca_KeyDown and looked up through the combo in
    ''' txtRicerca_KeyPress.
    ''' </summary>
    Private strRicerca As String = String.Empty

    Public dtCollezioni As DataTable

    Private WithEvents dvRicerca As DataView
    ''' <summary>
    ''' Column the view is sorted on, with any DESC suffix and brackets removed; when empty, typing
    ''' is ignored.
    ''' </summary>
    Private CampoRicerca As String


    ''' <summary>
    ''' Handed from KeyDown to KeyPress: bAccettaChar decides whether the typed character is
    ''' appended to the text box or swallowed, and bRicerca decides whether a FindString search
    ''' runs.
    ''' </summary>
    Dim bAccettaChar As Boolean
    Dim bRicerca As Boolean

    Private WithEvents gridRicerca As New Configurazioni.MyDataGrid
    Private ReadOnly gridRicerca_colNome As New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridRicerca_colDescrizione As New Configurazioni.MyDataGridTextColumn
    Private ReadOnly lblRicerca As New Configurazioni.MyLabel(1)
    Private WithEvents txtRicerca As New Configurazioni.MyTextBox(1)
    Private WithEvents cmbRicerca As New Configurazioni.MyComboBox(1)
    ''' <summary>
    ''' Last valid combo index; it restores the position when a search finds nothing, and OK uses it
    ''' to fetch the row. It starts at 0.
    ''' </summary>
    Dim oldRowSelected As Integer

    Private ReadOnly tlbStandard As New MyBubbleBar
    Private ReadOnly tlbBtnHelp As New MyBubbleBarButton
    Private ReadOnly tlbBtnNuovo As New MyBubbleBarButton

    ''' <summary>
    ''' Maps each grid column's DataField to its localized header, which lblRicerca shows for the
    ''' current sort column.
    ''' </summary>
    Dim collIntestazioni As New Dictionary(Of String, String)

    Private ReadOnly btnOK As New Configurazioni.MyButton(1)
    Private ReadOnly btnAnnulla As New Configurazioni.MyButton(1)

    ''' <summary>
    ''' Result fields: OK sets a row, New sets Nothing, and both set bSeleziona to True; Annulla
    ''' leaves them unchanged.
    ''' </summary>
    Public bSeleziona As Boolean
    Public RowCollezione As DataRow


    ''' <summary>
    ''' The form is built while hidden and shown at the end. Grid layout comes before the buttons
    ''' and the window size because both are computed from the grid's position and size.
    ''' </summary>
    Private Sub Collezione_Load(ByVal sender As Object,
                                ByVal e As System.EventArgs) Handles MyBase.Load

        AddHandler btnOK.Click, AddressOf btnOK_Click
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

        Me.Visible = False

        With ConfigurazioniSoftware
            .DefinizioneObjStd(Me, "")
            Text = .DescrizioniInLingua(62)
        End With

        'toolbar
        With tlbBtnHelp
            .ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Help) + " (" + ConfigurazioniSoftware.Constants.Key.Help.ToString() + ")"
            .Image = ConfigurazioniSoftware.ToolbarImageList("HELP")
            tlbStandard.MenuBarTab.Items.Add(tlbBtnHelp)
            AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click
        End With

        With tlbBtnNuovo
            .ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Nuovo) + " (" + ConfigurazioniSoftware.Constants.Key.Nuovo.ToString() + ")"
            .Image = ConfigurazioniSoftware.ToolbarImageList("NUOVO")
            tlbStandard.MenuBarTab.Items.Add(tlbBtnNuovo)
            AddHandler tlbBtnNuovo.Click, AddressOf tlbBtnNuovo_Click
        End With

        Me.Controls.Add(tlbStandard)

        ' dtCollezioni must be assigned before Load and must have a Catalogo column, because the
        ' view is sorted on it further down.
        dvRicerca = New DataView(dtCollezioni, String.Empty, String.Empty, DataViewRowState.CurrentRows)

        'txt Ricerca
        With txtRicerca
            .Top = 40 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo
            .Width = 300 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        End With

        Me.Controls.Add(txtRicerca)

        With lblRicerca
            .AutoSize = False
            .Text = String.Empty
            .Top = txtRicerca.Top + ((txtRicerca.Height - .Height) / 2)
            .Width = 120 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        End With
        Me.Controls.Add(lblRicerca)


        ' The combo is placed far off screen, so it is never seen; it only holds focus, receives
        ' keys and searches the shared view.
        With cmbRicerca
            .Top = -1000
            .Left = -1000
            .DataSource = dvRicerca
        End With
        Me.Controls.Add(cmbRicerca)

        DefinizioneGrid()

        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        With btnAnnulla
            .Text = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla)
            ' Annulla sits 5 scaled units below the grid, right-aligned with the grid's right
            ' edge; OK goes 30 units further left.
            .Top = gridRicerca.Top + gridRicerca.Height + (5 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
            .Left = gridRicerca.Left + gridRicerca.Width - .Width
        End With

        Me.Controls.Add(btnAnnulla)

        With btnOK
            .Text = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.OK)
            .Top = btnAnnulla.Top
            .Left = btnAnnulla.Left - .Width - (30 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
        End With

        Me.Controls.Add(btnOK)

        'ingrandimento finestra in base alla posizione dei controlli
        Me.Width = gridRicerca.Width + (30 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
        Me.Height = btnAnnulla.Top + btnAnnulla.Height + (35 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)

        'lettura immagine di sfondo
        If ConfigurazioniSoftware.CurrentOptions.FileSfondo.Length > 0 AndAlso FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.CurrentOptions.FileSfondo) Then
            Me.BackgroundImage = System.Drawing.Image.FromFile(ConfigurazioniSoftware.CurrentOptions.FileSfondo)
        End If

        tlbStandard.ToolTip.Left = Me.Width() - tlbStandard.ToolTip.Width()
        tlbStandard.ToolTip.Height = tlbStandard.Height

        Me.CenterToActiveScreen()

        ' The sort is set after binding so that the ListChanged it raises finds a data source. The
        ' direct call below then sets up the label, text box and combo for the Catalogo column.
        gridRicerca.SetDataBinding(dvRicerca, String.Empty, True)
        dvRicerca.Sort = "Catalogo"

        dvRicerca_ListChanged(Nothing, Nothing)

        Me.Visible = True

    End Sub

    Private Sub Collezione_KeyDown(sender As Object,
         e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
            FunzioniToolbar("HELP")
        End If

    End Sub
    ''' <summary>
    ''' Grid and combo are unbound before the view they read from is disposed. The background image
    ''' is disposed because Image.FromFile keeps the file open until then.
    ''' </summary>
    Private Sub Collezione_FormClosing(sender As Object,
                e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        Me.gridRicerca.DataSource = Nothing
        Me.cmbRicerca.DataSource = Nothing
        collIntestazioni = Nothing

        dvRicerca.Dispose()
        If Me.BackgroundImage IsNot Nothing Then Me.BackgroundImage.Dispose()
        Me.Dispose()

    End Sub


    Private Sub btnAnnulla_Click(sender As Object,
                            e As EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Each column's DataField is also registered in collIntestazioni. Only these two fields can be
    ''' sort columns, since the header lookup in dvRicerca_ListChanged throws for any other key.
    ''' </summary>
    Private Sub DefinizioneGrid()

        With gridRicerca_colNome
            .IndiceDescrizione = 17
            .DataField = "Catalogo"
            .Allineamento = MyDataGridTextColumn.valAllineamento.Sinistra
            .Width = 250 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
            collIntestazioni.Add(.DataField, ConfigurazioniSoftware.DescrizioniInLingua(.IndiceDescrizione))
        End With

        With gridRicerca_colDescrizione
            .IndiceDescrizione = 18
            .DataField = "Descrizione"
            .Allineamento = MyDataGridTextColumn.valAllineamento.Sinistra
            .Width = 650 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
            collIntestazioni.Add(.DataField, ConfigurazioniSoftware.DescrizioniInLingua(.IndiceDescrizione))
        End With


        With gridRicerca
            ' The grid is placed 10 scaled units below the search text box; the buttons and window
            ' size in Load are derived from it.
            .Top = txtRicerca.Top + txtRicerca.Height + (10 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
            .Left = 10 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
            .Height = 600 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo
            .AllowAddNew = False
            .EditActive = False
            .AllowSort = True
            .MarqueeStyle = MarqueeEnum.HighlightRow
            .FlatStyle = FlatModeEnum.Flat
            .Columns.Add(gridRicerca_colNome)
            .Columns.Add(gridRicerca_colDescrizione)

        End With

        Me.Controls.Add(gridRicerca)

    End Sub

    ''' <summary>
    ''' Whichever of the grid or text box gets focus, focus moves to the hidden combo, so its key
    ''' handlers receive all typing.
    ''' </summary>
    Private Sub gridRicerca_GotFocus(ByVal sender As Object,
                                    ByVal e As System.EventArgs) Handles gridRicerca.GotFocus, txtRicerca.GotFocus
        cmbRicerca.Focus()
    End Sub

    Private Sub gridRicerca_Click(sender As Object,
                                   e As EventArgs) Handles gridRicerca.Click
        ' Keeps the combo, and through it oldRowSelected, in step with a row clicked in the grid.
        If gridRicerca.Row <> cmbRicerca.SelectedIndex Then
            cmbRicerca.SelectedIndex = gridRicerca.Row
        End If
    End Sub
    ''' <summary>
    ''' Runs on every view change, such as a new sort, but only once the grid is bound. It works out
    ''' the search column, relabels and clears the search box, recenters both, and points the combo
    ''' at that column.
    ''' </summary>
    Private Sub dvRicerca_ListChanged(ByVal sender As Object,
                                     ByVal e As System.ComponentModel.ListChangedEventArgs) Handles dvRicerca.ListChanged

        Dim Campo As String

        If gridRicerca.DataSource IsNot Nothing Then

            ' Example: a sort of "[Descrizione] DESC" loses the last five characters, then its
            ' brackets, giving Descrizione.
            If FunzioniStringhe.Stringa_Destra(dvRicerca.Sort, 5).ToUpper = " DESC" Then
                Campo = dvRicerca.Sort.Substring(0, dvRicerca.Sort.Length - 5)
            Else
                Campo = dvRicerca.Sort
            End If

            If Campo.Substring(0, 1) = "[" Then          'primo carattere
                Campo = Campo.Substring(1, Campo.Length - 2)
            End If

            CampoRicerca = Campo

            lblRicerca.Text = collIntestazioni.Item(CampoRicerca)

            With txtRicerca
                .Visible = False
                .Text = String.Empty
                .Visible = True
            End With

            ' The label and text box are centred as a pair on half the grid's right edge. With
            ' factor 1, grid Left 10 and Width 920: label Left = (920+10-120-300-10)/2 = 250, and
            ' text Left = 250+120+10 = 380.
            lblRicerca.Left = (gridRicerca.Width + gridRicerca.Left - lblRicerca.Width - txtRicerca.Width - (10 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)) / 2

            txtRicerca.Left = lblRicerca.Left + lblRicerca.Width + (10 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)

            ' Showing the sort column makes FindString match against it. Index 0 moves the grid to
            ' the first row in the new order.
            With cmbRicerca
                .DisplayMember = Campo
                .SelectedIndex = 0
            End With

            gridRicerca.AllowColSelect = False

        End If

    End Sub

    ''' <summary>
    ''' Sets up the flags and the prefix that txtRicerca_KeyPress acts on for the same keystroke.
    ''' </summary>
    Private Sub txtRicerca_KeyDown(ByVal sender As Object,
                                    ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtRicerca.KeyDown

        ' Escape leaves bRicerca as it was, and the Escape character is swallowed in KeyPress.
        If e.KeyCode = Keys.Escape Then
            bAccettaChar = False
            Exit Sub
        End If

        bAccettaChar = True

        If CampoRicerca.ToUpper = String.Empty Then
            bAccettaChar = False
            bRicerca = False
            Exit Sub
        End If

        Select Case e.KeyCode
            ' Backspace trims the text itself, and KeyPress then swallows the character because
            ' bAccettaChar is False. With empty text, strRicerca keeps its previous value.
            Case System.Windows.Forms.Keys.Back
                bRicerca = True
                bAccettaChar = False
                If txtRicerca.Text.Length > 0 Then
                    txtRicerca.Text = txtRicerca.Text.Substring(0, txtRicerca.Text.Length - 1)
                    strRicerca = txtRicerca.Text
                    Exit Sub
                End If
            Case Else
                bRicerca = True
                bAccettaChar = True
                ' The key code is converted to a character and appended. Example: text "AB" plus
                ' key C gives the prefix "ABC" before the character itself is shown.
                strRicerca = txtRicerca.Text + ChrW(e.KeyCode)
        End Select

    End Sub

    ''' <summary>
    ''' The text box is appended to by hand, because keystrokes usually arrive through the focused
    ''' combo.
    ''' </summary>
    Private Sub txtRicerca_KeyPress(ByVal sender As Object,
                                    ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtRicerca.KeyPress
        Dim nNewRow As Integer

        If Not bAccettaChar Then
            e.Handled = True
        Else
            txtRicerca.Text += e.KeyChar
        End If

        If bRicerca Then
            ' When no match is found (-1), the selection goes back to the last valid row, so the
            ' grid does not jump.
            nNewRow = cmbRicerca.FindString(strRicerca)

            If nNewRow = -1 Then
                If Not oldRowSelected = -1 Then
                    cmbRicerca.SelectedIndex = oldRowSelected
                End If
            Else
                cmbRicerca.SelectedIndex = nNewRow
            End If
        End If


    End Sub
    Private Sub cmbRicerca_KeyDown(ByVal sender As Object,
                                    ByVal e As System.Windows.Forms.KeyEventArgs) Handles cmbRicerca.KeyDown
        ' The combo selection is reset to the last recorded row before the key is passed on to the
        ' text box logic.
        cmbRicerca.SelectedIndex = oldRowSelected
        txtRicerca_KeyDown(txtRicerca, e)
    End Sub
    Private Sub cmbRicerca_KeyPress(ByVal sender As Object,
                                    ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles cmbRicerca.KeyPress
        txtRicerca_KeyPress(txtRicerca, e)
    End Sub
    Private Sub cmbRicerca_SelectedIndexChanged(ByVal sender As Object,
                                                ByVal e As System.EventArgs) Handles cmbRicerca.SelectedIndexChanged
        ' Only real selections (not -1) move the grid and update oldRowSelected.
        Dim nRow As Integer = cmbRicerca.SelectedIndex

        If Not nRow = -1 Then
            gridRicerca.Row = nRow
            oldRowSelected = nRow
        End If
    End Sub

    Private Sub tlbBtnHelp_Click(sender As Object,
                                 e As EventArgs)
        FunzioniToolbar("HELP")
    End Sub

    Private Sub tlbBtnNuovo_Click(sender As Object,
                               e As EventArgs)
        FunzioniToolbar("NUOVO")
    End Sub

    ''' <summary>
    ''' New closes with bSeleziona True and no row, so the caller can tell it apart from a pick. The
    ''' help topic depends on the user's language setting.
    ''' </summary>
    Private Sub FunzioniToolbar(CodiceFunzione As String)

        Select Case CodiceFunzione
            Case "NUOVO"
                RowCollezione = Nothing
                bSeleziona = True
                Me.Close()
            Case "HELP"
                If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                    ConfigurazioniSoftware.Help_Avvia("Ricerca Archivio")
                Else
                    ConfigurazioniSoftware.Help_Avvia("File Search")
                End If
            Case Else
                Exit Sub
        End Select

        Exit Sub

    End Sub

    ''' <summary>
    ''' A left double-click on the grid acts like OK on the current row.
    ''' </summary>
    Private Sub gridRicerca_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles gridRicerca.MouseDoubleClick
        If e.Button = Windows.Forms.MouseButtons.Left Then
            btnOK_Click(sender, e)
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs)
        ' oldRowSelected indexes the view in its current sort order, which is the same order the
        ' grid shows. An empty list has no row to choose.
        If dvRicerca.Count = 0 Then Return
        RowCollezione = dvRicerca(oldRowSelected).Row
        ' The table row found above is passed back through RowCollezione, and bSeleziona marks
        ' that a choice was made.
        bSeleziona = True
        Me.Close()
    End Sub

End Class
