''' <summary>
''' A dialog that lists data archives and either saves the checked ones to a folder or restores them
''' from it, depending on TipoOperazione. The caller must set dsCopie, dtCopie and TipoOperazione
''' before the form loads, because Form_Load builds the grid from them. DefinizioneGrid copies
''' dtCopie into the private table dtGrid, adding a selection flag and, for backup, a day count,
''' then binds a sorted view of it. btnOK_Click walks dtGrid and passes each checked archive name,
''' with the folder shown in the text box, to Configurazioni.Backup. That folder starts as
''' PercorsoFilesCopie and changes only through the folder dialog.
''' </summary>
Public Class Backup
    Inherits Configurazioni.MyForm

#Region "Gestione Funzioni Pubbliche"
    ''' <summary>
    ''' Must contain a PARAMETRI table whose first row has an UltimaSegnalazione date;
    ''' DefinizioneGrid reads it only for archives with no last save date.
    ''' </summary>
    Public dsCopie As DataSet
    ''' <summary>
    ''' Source rows for the grid: each of its columns is copied into dtGrid by name, and it must
    ''' include Archivio, UltimaModifica and UltimoSalvataggio, which the grid columns, the day
    ''' count and btnOK_Click read.
    ''' </summary>
    Public dtCopie As DataTable
    ''' <summary>
    ''' "BACKUP" selects saving, the extra day column and sorting by days; any other value means
    ''' restore, with sorting by last save date.
    ''' </summary>
    Public TipoOperazione As String
#End Region

#Region "Gestione Funzioni Private"
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
    ''' <summary>
    ''' Working copy owned by this form, bound to the grid through a DataView and released in
    ''' Form_Disposed.
    ''' </summary>
    Private ReadOnly dtGrid As New DataTable
#End Region

#Region "Controls"
    Private ReadOnly gridCopie As New Configurazioni.MyDataGrid
    Private ReadOnly gridCopie_colSeleziona As New Configurazioni.MyDataGridCheckBoxColumn
    Private ReadOnly gridCopie_colArchivio As New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridCopie_colUltimaModifica As New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridCopie_colUltimoSalvataggio As New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridCopie_colGiorniUltimoSalvataggio As New Configurazioni.MyDataGridNumericColumn

    Private ReadOnly lblPercorsoSalvataggio As New Configurazioni.MyLabel(1)
    Private ReadOnly txtPercorsoSalvataggio As New Configurazioni.MyTextBox(1)
    Private ReadOnly btnPercorsoSalvataggio As New Configurazioni.MyButton(1)

    Private ReadOnly btnOK As New Configurazioni.MyButton(1)
    Private ReadOnly btnAnnulla As New Configurazioni.MyButton(1)

    Private ReadOnly tlbStandard As New Configurazioni.MyBubbleBar
    Private ReadOnly tlbBtnHelp As New Configurazioni.MyBubbleBarButton
#End Region

#Region "Inizializzazioni Private"
#Region "Form"
    ''' <summary>
    ''' Order matters here: DefinizioneGrid runs before the path row is placed because that row is
    ''' derived from the grid's row, and ConfiguraOggetti runs last because it sizes the form from
    ''' controls already added.
    ''' </summary>
    Private Sub Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        AddHandler btnPercorsoSalvataggio.Click, AddressOf btnPercorsoSalvataggio_Click
        AddHandler btnOK.Click, AddressOf btnOK_Click
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

        ' The form stays hidden while controls are created and laid out, and is shown again only
        ' at the end.
        Visible = False
        With ConfigurazioniSoftware
            .DefinizioneObjStd(Me, "")
            If TipoOperazione = "BACKUP" Then
                Text = .DescrizioniInLingua(43)
            Else
                Text = .DescrizioniInLingua(20)
            End If
        End With

        tlbBtnHelp.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Help) & " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString() & ")"

        tlbBtnHelp.Image = ConfigurazioniSoftware.ToolbarImageList("HELP")
        tlbStandard.MenuBarTab.Items.Add(tlbBtnHelp)
        AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click
        Controls.Add(tlbStandard)

        DefinizioneGrid()
        With lblPercorsoSalvataggio
            .IndiceDescrizione = 780
            ' Rows are relative: the grid is row 1, the path label, text box and button are row 2,
            ' and Annulla and OK share row 3.
            .PosizioneRiga = gridCopie.PosizioneRiga + 1
            .PosizioneColonna = 1
        End With
        Controls.Add(lblPercorsoSalvataggio)

        With txtPercorsoSalvataggio
            .PosizioneRiga = lblPercorsoSalvataggio.PosizioneRiga
            .PosizioneColonna = 2
            .Text = ConfigurazioniSoftware.PercorsoFilesCopie
            ' The text box is read-only to the user; only btnPercorsoSalvataggio_Click changes its
            ' text.
            .Enabled = False
        End With
        Controls.Add(txtPercorsoSalvataggio)

        With btnPercorsoSalvataggio
            .IndiceDescrizione = 719
            .AutoSize = True
            .PosizioneRiga = txtPercorsoSalvataggio.PosizioneRiga
        End With
        Controls.Add(btnPercorsoSalvataggio)


        With btnAnnulla
            .IndiceDescrizione = 9
            .PosizioneRiga = txtPercorsoSalvataggio.PosizioneRiga + 1
        End With
        Controls.Add(btnAnnulla)

        With btnOK
            .IndiceDescrizione = 46
            .PosizioneRiga = btnAnnulla.PosizioneRiga
        End With
        Controls.Add(btnOK)

        ConfiguraOggetti()

        Visible = True
    End Sub

    Private Sub Form_KeyPress(sender As Object, e As KeyPressEventArgs) Handles MyBase.KeyPress
        ' Enter moves focus to the next control, as Tab does.
        If (e.KeyChar = ControlChars.Cr) Then SendKeys.Send(vbTab)
    End Sub

    Private Sub Form_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then FunzioniToolbar("HELP")
    End Sub

    Private Sub Form_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Disposing here raises Disposed, where the working table and any background image are
        ' released.
        Dispose()
    End Sub

    Private Sub Form_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed
        dtGrid.Dispose()
        If BackgroundImage IsNot Nothing Then BackgroundImage.Dispose()
    End Sub
#End Region

#End Region

#Region "Inizializzazioni Standard"
#Region "Oggetti dell'Interfaccia"
#Region "Form"
    Private Sub ConfiguraOggetti()
        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        ' Keeps both date columns at least 150 scaled units wide, widening the grid by the same
        ' amount first. With a factor of 1 and a column 110 wide, the grid grows by 40 and the
        ' column becomes 150.
        Dim LarghezzaMinima As Integer = 150 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        If gridCopie_colUltimoSalvataggio.Width < LarghezzaMinima Then
            gridCopie.Width += LarghezzaMinima - gridCopie_colUltimoSalvataggio.Width
            gridCopie.Splits(0).DisplayColumns(gridCopie_colUltimoSalvataggio).Width = LarghezzaMinima
        End If
        If gridCopie_colUltimaModifica.Width < LarghezzaMinima Then
            gridCopie.Width += LarghezzaMinima - gridCopie_colUltimaModifica.Width
            gridCopie.Splits(0).DisplayColumns(gridCopie_colUltimaModifica).Width = LarghezzaMinima
        End If

        ' Both buttons are right-aligned to the grid's right edge, and the text box stretches up
        ' to a 10-unit gap before the browse button.
        btnPercorsoSalvataggio.Left = gridCopie.Left + gridCopie.Width - btnPercorsoSalvataggio.Width
        txtPercorsoSalvataggio.Width = btnPercorsoSalvataggio.Left - txtPercorsoSalvataggio.Left - (10 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
        btnAnnulla.Left = gridCopie.Left + gridCopie.Width - btnAnnulla.Width
        btnOK.Left = btnAnnulla.Left - btnOK.Width - (20 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)

        ' The form size follows the bottom-right button plus fixed margins, so it depends on the
        ' widths set above.
        Width = btnAnnulla.Left + btnAnnulla.Width + (20 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
        Height = btnAnnulla.Top + btnAnnulla.Height + (45 * Configurazioni.MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)

        If ConfigurazioniSoftware.CurrentOptions.FileSfondo.Length > 0 Then
            ' A background image is loaded only when the option names a file that exists.
            If FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.CurrentOptions.FileSfondo) Then BackgroundImage = Image.FromFile(ConfigurazioniSoftware.CurrentOptions.FileSfondo)
        End If

        tlbStandard.ToolTip.Left = Width - tlbStandard.ToolTip.Width
        tlbStandard.ToolTip.Height = tlbStandard.Height

        CenterToActiveScreen()
    End Sub

    Private Sub btnAnnulla_Click(sender As Object, e As EventArgs)
        Close()
    End Sub

    Private Sub tlbBtnHelp_Click(sender As Object, e As EventArgs)
        FunzioniToolbar("HELP")
    End Sub

    Private Sub FunzioniToolbar(ByVal CodiceFunzione As String)
        Select Case CodiceFunzione
            Case "HELP"
                ' Both languages open the same help topic.
                If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                    ConfigurazioniSoftware.Help_Avvia("Backup")
                Else
                    ConfigurazioniSoftware.Help_Avvia("Backup")
                End If
        End Select
    End Sub
#End Region

#Region "Grid"
    Private Sub DefinizioneGrid()
        With gridCopie_colArchivio
            .IndiceDescrizione = 17
            .DataField = "Archivio"
            .Locked = True
        End With

        With gridCopie_colUltimaModifica
            .IndiceDescrizione = 82
            .DataField = "UltimaModifica"
            .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.Centro
            .Locked = True
        End With

        With gridCopie_colUltimoSalvataggio
            .IndiceDescrizione = 83
            .DataField = "UltimoSalvataggio"
            .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.Centro
            .Locked = True
        End With

        ' The day column is configured here and added below only for backup, matching the
        ' GiorniUltimoSalvataggio column added to dtGrid.
        If TipoOperazione = "BACKUP" Then
            With gridCopie_colGiorniUltimoSalvataggio
                .IndiceDescrizione = 84
                .DataField = "GiorniUltimoSalvataggio"
                .Locked = True
            End With
        End If

        With gridCopie
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            .AllowDelete = False
            .AllowAddNew = False
            .VScrollBar.Style = C1.Win.C1TrueDBGrid.ScrollBarStyleEnum.Standard
            ' Visible rows are capped at 20. With 35 archives the grid shows 20 and scrolls, and
            ' with 0 archives MaxRow is 0.
            If dtCopie.Rows.Count > 20 Then
                .MaxRow = 20
            Else
                .MaxRow = dtCopie.Rows.Count
            End If
            .Columns.Add(gridCopie_colSeleziona)
            .Columns.Add(gridCopie_colArchivio)
            .Columns.Add(gridCopie_colUltimaModifica)
            .Columns.Add(gridCopie_colUltimoSalvataggio)
            If TipoOperazione = "BACKUP" Then .Columns.Add(gridCopie_colGiorniUltimoSalvataggio)
        End With
        Controls.Add(gridCopie)

        Dim itValoriTrue As New C1.Win.C1TrueDBGrid.ValueItem
        Dim itValoriFalse As New C1.Win.C1TrueDBGrid.ValueItem

        ' The check column stores Boolean values, and these items map the strings "True" and
        ' "False" to the ON and OFF images.
        itValoriTrue.Value = True.ToString
        itValoriTrue.DisplayValue = ConfigurazioniSoftware.imlCheck.Images("ON")
        itValoriFalse.Value = False.ToString
        itValoriFalse.DisplayValue = ConfigurazioniSoftware.imlCheck.Images("OFF")
        With gridCopie_colSeleziona
            .IndiceDescrizione = 85
            .DataField = "Seleziona"
            .ValueItems.Values.Add(itValoriTrue)
            .ValueItems.Values.Add(itValoriFalse)
        End With

        With dtGrid
            With .Columns
                ' Column order is Seleziona, then the dtCopie columns, then
                ' GiorniUltimoSalvataggio last. The fill loop goes in index order, so both date
                ' cells are already copied when the day count reads them.
                .Add("Seleziona", GetType(Boolean))
                Dim dtColonna As DataColumn
                For Each dtColonna In dtCopie.Columns
                    .Add(dtColonna.ToString, dtColonna.DataType)
                Next
                If TipoOperazione = "BACKUP" Then .Add("GiorniUltimoSalvataggio", GetType(Integer))
            End With

            Dim dtRigaGrid As DataRow
            Dim dtXML As DataTable = dsCopie.Tables("PARAMETRI")
            Dim dtRiga As DataRow
            For Each dtRiga In dtCopie.Rows
                dtRigaGrid = .Rows.Add()
                For n As Integer = 0 To .Columns.Count - 1
                    Select Case dtGrid.Columns(n).ColumnName.ToUpper
                        Case "SELEZIONA"
                            dtRigaGrid.Item(n) = False
                        Case "GIORNIULTIMOSALVATAGGIO"
                            ' For an archive never saved, the count is the absolute day difference
                            ' between its last change and UltimaSegnalazione. For example, a
                            ' change 10 days before that date gives 10.
                            If dtRigaGrid.Item("UltimoSalvataggio") Is DBNull.Value Then
                                dtRigaGrid.Item(n) = Math.Abs(DateDiff(DateInterval.Day, dtRigaGrid.Item("UltimaModifica"), dtXML.Rows(0).Item("UltimaSegnalazione")))
                            Else
                                ' For a saved archive, the count is the days from the last save to
                                ' the last change, or 0 if the change is not later. A save on the
                                ' 1st and a change on the 5th give 4.
                                If DateDiff(DateInterval.Day, dtRigaGrid.Item("UltimoSalvataggio"), dtRigaGrid.Item("UltimaModifica")) > 0 Then
                                    dtRigaGrid.Item(n) = DateDiff(DateInterval.Day, dtRigaGrid.Item("UltimoSalvataggio"), dtRigaGrid.Item("UltimaModifica"))
                                Else
                                    dtRigaGrid.Item(n) = 0
                                End If
                            End If
                        Case Else
                            dtRigaGrid.Item(n) = dtRiga.Item(dtGrid.Columns(n).ColumnName)
                    End Select
                Next
            Next
            dtXML.Dispose()
        End With

        Dim dvGrid As DataView
        If TipoOperazione = "BACKUP" Then
            ' The empty filter keeps all rows. Backup lists archives with the most unsaved days
            ' first, while restore lists the most recently saved first. Checkbox edits in the grid
            ' land in dtGrid rows, which btnOK_Click reads.
            dvGrid = New DataView(dtGrid, String.Empty, "[GiorniUltimoSalvataggio] DESC", DataViewRowState.CurrentRows)
        Else
            dvGrid = New DataView(dtGrid, String.Empty, "[UltimoSalvataggio] DESC", DataViewRowState.CurrentRows)
        End If
        gridCopie.SetDataBinding(dvGrid, String.Empty, True)
    End Sub

    ''' <summary>
    ''' Processes the checked rows one by one in dtGrid's own order, not the sorted view's. The
    ''' completion message appears even when nothing is checked.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs)
        Cursor = Cursors.WaitCursor
        Dim pPercorsoArchivioDati As String
        Dim pNomeArchivio As String = String.Empty

        Dim objBackup As New Configurazioni.Backup
        objBackup.ConfigurazioniSoftware = ConfigurazioniSoftware


        For Each dtRigaGrid As DataRow In dtGrid.Rows
            If CBool(dtRigaGrid.Item("Seleziona")) Then
                ' Spaces become underscores in the name passed on. For example, "Archivio A" is
                ' handled as "Archivio_A".
                pNomeArchivio = dtRigaGrid.Item("Archivio").ToString.Replace(" ", "_")
                pPercorsoArchivioDati = ConfigurazioniSoftware.PercorsoFilesDB & pNomeArchivio
                ' If only a folder under the spaced name exists, it is copied to the underscored
                ' name first, so the save or restore finds it there. When the underscored folder
                ' already exists, no copy is made.
                If Not FunzioniFiles.Directory.TestaEsistenza(pPercorsoArchivioDati) AndAlso _
                    dtRigaGrid.Item("Archivio").ToString.Contains(" ") AndAlso _
                    FunzioniFiles.Directory.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesDB & dtRigaGrid.Item("Archivio").ToString) Then
                    My.Computer.FileSystem.CopyDirectory(ConfigurazioniSoftware.PercorsoFilesDB & dtRigaGrid.Item("Archivio").ToString, pPercorsoArchivioDati)
                End If
                If TipoOperazione = "BACKUP" Then
                    ' The folder path in the text box is passed as shown, normally ending with a
                    ' backslash.
                    objBackup.SalvataggioArchivi(pNomeArchivio, txtPercorsoSalvataggio.Text)
                Else
                    ' A backup missing from the folder fails before the live data is touched: the
                    ' reason is told and the form stays open, with no completion message.
                    Try
                        objBackup.RipristinaArchivi(pNomeArchivio, txtPercorsoSalvataggio.Text)
                    Catch ex As IO.IOException
                        Cursor = Cursors.Default
                        MessageBox.Show(ex.Message, ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Error)
                        ' Archives handled earlier in the loop stay as they are, later checked
                        ' rows are not processed, and only IOException is caught here.
                        Exit Sub
                    End Try
                End If
            End If
        Next

        MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(186), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Cursor = Cursors.Default

        Close()
    End Sub

    ''' <summary>
    ''' The folder dialog always opens at PercorsoFilesCopie, not at the path currently in the text
    ''' box. Cancelling or getting an empty path leaves the text unchanged.
    ''' </summary>
    Private Sub btnPercorsoSalvataggio_Click(sender As Object, e As EventArgs)
        Cursor = Cursors.WaitCursor
        Dim objCartelle As New FolderBrowserDialog

        With objCartelle
            .Description = ConfigurazioniSoftware.DescrizioniInLingua(780)
            .SelectedPath = ConfigurazioniSoftware.PercorsoFilesCopie
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                ' A trailing backslash is appended, so the text ends with a separator as
                ' PercorsoFilesCopie is expected to.
                If .SelectedPath.Length > 0 Then txtPercorsoSalvataggio.Text = .SelectedPath & "\"
            End If
        End With
        objCartelle.Dispose()

        Cursor = Cursors.Default
    End Sub
#End Region
#End Region

#End Region
End Class
