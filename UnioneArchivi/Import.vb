' Merges the records of a secondary archive into a main archive. Each archive is a folder of XML
' data files whose names are "A" plus a number, with Tabelle and Foto subfolders, and a structure
' file beside the folder that lists its fields. Picking the main folder loads its typed fields
' into tvwCampi and collStrutturaCampi. Picking the secondary folder checks its structure against
' that dictionary, so the main must be chosen first, and choosing it again clears the secondary.
' Import then appends every secondary row under new codes, splitting the rows into files of
' RecordMAX, and copies the related table and photo files.
Imports Configurazioni
Imports FunzioniComuni
Imports System.IO
Imports System.Windows.Forms

Public Class Import
    Inherits MyForm
    ''' <summary>
    ''' Supplies Stringa_Destra and String_Repeat, which build the data file names written during
    ''' Import.
    ''' </summary>
    Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe
    ''' <summary>
    ''' Supplies the existence checks used before every structure file, photo and background file is
    ''' read.
    ''' </summary>
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
    Private ReadOnly lblArchivioPrincipale As New Configurazioni.MyLabel(1)
    Private ReadOnly lblArchivioSecondario As New Configurazioni.MyLabel(1)
    ''' <summary>
    ''' Shows the chosen main folder path with a trailing backslash, so Import can append file names
    ''' straight to it; an empty text means no main archive is selected.
    ''' </summary>
    Private ReadOnly txtArchivioPrincipale As New Configurazioni.MyLabel(1)
    ''' <summary>
    ''' Holds the secondary folder path, or is left empty when the folder fails the structure
    ''' checks; Import does nothing while it is empty.
    ''' </summary>
    Private ReadOnly txtArchivioSecondario As New Configurazioni.MyLabel(1)
    Private ReadOnly btnArchivioPrincipale As New Configurazioni.MyButton(1)
    Private ReadOnly btnArchivioSecondario As New Configurazioni.MyButton(1)
    ''' <summary>
    ''' A single folder dialog serves both browse buttons, so each handler sets its Description and
    ''' SelectedPath again before showing it.
    ''' </summary>
    Private ReadOnly dlgFolder As New FolderBrowserDialog
    ''' <summary>
    ''' Maps "C" plus each typed field's Codice to its Tipo for the main archive. Its keys match the
    ''' tvwCampi node names, and it is the reference the secondary archive is checked against.
    ''' </summary>
    Private ReadOnly collStrutturaCampi As New Dictionary(Of String, String)
    Private ReadOnly panelChiavi As New Configurazioni.MyPanel
    Private ReadOnly lblCampi As New Configurazioni.MyLabel(1)
    Private ReadOnly lblChiavi As New Configurazioni.MyLabel(1)
    ''' <summary>
    ''' Lists the main archive's fields that are not yet chosen as keys; the two buttons move nodes
    ''' between this tree and tvwChiavi.
    ''' </summary>
    Private ReadOnly tvwCampi As New Configurazioni.MyTreeViewCheck
    Private ReadOnly tvwChiavi As New Configurazioni.MyTreeViewCheck
    Private ReadOnly btnChiaveAggiungi As New Configurazioni.MyButton(1)
    Private ReadOnly btnChiaveRimuovi As New Configurazioni.MyButton(1)
    Private ReadOnly btnImport As New Configurazioni.MyButton(1)
    Private ReadOnly btnAnnulla As New Configurazioni.MyButton(1)
    ''' <summary>
    ''' Wires the click handlers, creates every control with a grid row and column or a description
    ''' index, and calls ConfiguraOggetti last, which needs all the controls already added in order
    ''' to size and place them.
    ''' </summary>
    Private Sub Import_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        AddHandler btnArchivioPrincipale.Click, AddressOf btnArchivioPrincipale_Click
        AddHandler btnArchivioSecondario.Click, AddressOf btnArchivioSecondario_Click
        AddHandler btnChiaveAggiungi.Click, AddressOf btnChiaveAggiungi_Click
        AddHandler btnChiaveRimuovi.Click, AddressOf btnChiaveRimuovi_Click
        AddHandler btnImport.Click, AddressOf btnImport_Click
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

        Visible = False
        With ConfigurazioniSoftware
            .DefinizioneObjStd(Me, "")
            Text = .DescrizioniInLingua(746)
        End With

        ' IndiceDescrizione selects the label's text from the language table, the same lookup as
        ' DescrizioniInLingua; PosizioneRiga and PosizioneColonna give grid positions that the
        ' standard configuration turns into coordinates.
        With lblArchivioPrincipale
            .IndiceDescrizione = 747
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            Controls.Add(lblArchivioPrincipale)
        End With

        With txtArchivioPrincipale
            .PosizioneRiga = lblArchivioPrincipale.PosizioneRiga
            .PosizioneColonna = lblArchivioPrincipale.PosizioneColonna + 1
            .AutoSize = False
            .Text = String.Empty
            ' Sizes are multiplied by the screen scale factors, so a 500 wide box stays
            ' proportionate on larger displays.
            .Width = 500 * MyGlobalScreen_Width_FattoreMoltiplicativo
            .BackgroundStyle.Border = DevComponents.DotNetBar.eStyleBorderType.Solid
            Controls.Add(txtArchivioPrincipale)
        End With

        With btnArchivioPrincipale
            .Height = 30 * MyGlobalScreen_Height_FattoreMoltiplicativo
            .Width = 30 * MyGlobalScreen_Width_FattoreMoltiplicativo
            .Image = ConfigurazioniSoftware.imlStandard.Images("APRI")
            Controls.Add(btnArchivioPrincipale)
        End With

        With lblArchivioSecondario
            .IndiceDescrizione = 748
            .PosizioneRiga = lblArchivioPrincipale.PosizioneRiga + 1
            .PosizioneColonna = lblArchivioPrincipale.PosizioneColonna
            Controls.Add(lblArchivioSecondario)
        End With

        With txtArchivioSecondario
            .PosizioneRiga = lblArchivioSecondario.PosizioneRiga
            .PosizioneColonna = txtArchivioPrincipale.PosizioneColonna
            .AutoSize = False
            .Text = String.Empty
            .Width = txtArchivioPrincipale.Width
            .BackgroundStyle.Border = DevComponents.DotNetBar.eStyleBorderType.Solid
            Controls.Add(txtArchivioSecondario)
        End With

        With btnArchivioSecondario
            .Height = btnArchivioPrincipale.Height
            .Width = btnArchivioPrincipale.Width
            .Image = btnArchivioPrincipale.Image
            Controls.Add(btnArchivioSecondario)
        End With

        ' The key panel takes the row under the secondary archive; its own children use grid rows
        ' counted from 1 inside the panel.
        panelChiavi.PosizioneRiga = txtArchivioSecondario.PosizioneRiga + 1
        Controls.Add(panelChiavi)

        With lblCampi
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            .Text = ConfigurazioniSoftware.DescrizioniInLingua(752)
            panelChiavi.Controls.Add(lblCampi)
        End With

        With lblChiavi
            .PosizioneRiga = lblCampi.PosizioneRiga
            .Text = ConfigurazioniSoftware.DescrizioniInLingua(753)
            panelChiavi.Controls.Add(lblChiavi)
        End With

        With tvwCampi
            .PosizioneRiga = lblCampi.PosizioneRiga + 1
            .PosizioneColonna = lblCampi.PosizioneColonna
            .ImageList = ConfigurazioniSoftware.imlCheck
            panelChiavi.Controls.Add(tvwCampi)
        End With

        ' tvwChiavi and the two buttons get no grid position, because ConfiguraOggetti places them
        ' by hand beside tvwCampi.
        tvwChiavi.ImageList = ConfigurazioniSoftware.imlCheck
        panelChiavi.Controls.Add(tvwChiavi)

        btnChiaveAggiungi.Image = ConfigurazioniSoftware.imlStandard.Images("AGGIUNGI")
        panelChiavi.Controls.Add(btnChiaveAggiungi)

        btnChiaveRimuovi.Image = ConfigurazioniSoftware.imlStandard.Images("RIMUOVI")
        panelChiavi.Controls.Add(btnChiaveRimuovi)

        btnAnnulla.IndiceDescrizione = 9
        Controls.Add(btnAnnulla)

        btnImport.IndiceDescrizione = 749
        Controls.Add(btnImport)

        ConfiguraOggetti()
    End Sub

    ''' <summary>
    ''' Frees the background images that ConfiguraOggetti loads into the form and the panel, since
    ''' each is a separate image object.
    ''' </summary>
    Private Sub Import_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed
        If BackgroundImage IsNot Nothing Then BackgroundImage.Dispose()
        If panelChiavi.BackgroundImage IsNot Nothing Then panelChiavi.BackgroundImage.Dispose()
    End Sub

    Private Sub btnAnnulla_Click(sender As Object, e As EventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Applies the standard layout to the form first, then overrides sizes and positions from left
    ''' to right and top to bottom, because each placement reads coordinates set by the steps before
    ''' it.
    ''' </summary>
    Private Sub ConfiguraOggetti()

        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        With tvwCampi
            .Width = 250 * MyGlobalScreen_Width_FattoreMoltiplicativo
            .Height = 210 * MyGlobalScreen_Height_FattoreMoltiplicativo
        End With

        ' tvwCampi is made at least as wide as either caption; tvwChiavi later copies its size, so
        ' both lists come out equal.
        If lblCampi.Width > tvwCampi.Width Then tvwCampi.Width = lblCampi.Width
        If lblChiavi.Width > tvwCampi.Width Then tvwCampi.Width = lblChiavi.Width

        ' The add button sits beside the top of tvwCampi with a 5 unit gap and is made square from
        ' its own height; the remove button is stacked below it.
        With btnChiaveAggiungi
            .Top = tvwCampi.Top
            .Left = tvwCampi.Left + tvwCampi.Width + 5 * MyGlobalScreen_Width_FattoreMoltiplicativo
            .Width = .Height
        End With

        With btnChiaveRimuovi
            .Top = btnChiaveAggiungi.Top + btnChiaveAggiungi.Height + 5 * MyGlobalScreen_Width_FattoreMoltiplicativo
            .Left = btnChiaveAggiungi.Left
            .Width = btnChiaveAggiungi.Width
        End With

        If panelChiavi.Height < btnChiaveRimuovi.Top + btnChiaveRimuovi.Height + 5 * MyGlobalScreen_Height_FattoreMoltiplicativo Then panelChiavi.Height = btnChiaveRimuovi.Top + btnChiaveRimuovi.Height + 5 * MyGlobalScreen_Height_FattoreMoltiplicativo

        ' The keys caption and tvwChiavi start after the buttons, so the layout reads fields,
        ' buttons, keys.
        lblChiavi.Left = btnChiaveAggiungi.Left + btnChiaveAggiungi.Width + 5 * MyGlobalScreen_Width_FattoreMoltiplicativo
        With tvwChiavi
            .Top = tvwCampi.Top
            .Left = lblChiavi.Left
            .Width = tvwCampi.Width
            .Height = tvwCampi.Height
        End With

        ' The panel's width adds tvwCampi.Left after tvwChiavi, giving the same margin on the
        ' right as on the left; its height adds a 10 unit margin under the lists.
        panelChiavi.Width = tvwChiavi.Left + tvwChiavi.Width + tvwCampi.Left
        panelChiavi.Height = tvwCampi.Top + tvwCampi.Height + 10 * MyGlobalScreen_Height_FattoreMoltiplicativo

        ' Centres each browse button vertically on its path box; with a box 24 high and a button
        ' 30 high, the button's Top is 3 above the box.
        btnArchivioPrincipale.Top = txtArchivioPrincipale.Top + (txtArchivioPrincipale.Height - btnArchivioPrincipale.Height) / 2
        btnArchivioPrincipale.Left = txtArchivioPrincipale.Left + txtArchivioPrincipale.Width + 10 * MyGlobalScreen_Width_FattoreMoltiplicativo

        btnArchivioSecondario.Top = txtArchivioSecondario.Top + (txtArchivioSecondario.Height - btnArchivioSecondario.Height) / 2
        btnArchivioSecondario.Left = txtArchivioSecondario.Left + txtArchivioSecondario.Width + 10 * MyGlobalScreen_Width_FattoreMoltiplicativo

        ' Places the panel from the span between the main label's left edge and the browse
        ' button's right edge; for example, a right edge of 700, a label at 20 and a panel 540
        ' wide give a Left of (700 - 20 - 540) / 2 = 70.
        panelChiavi.Left = (btnArchivioPrincipale.Left + btnArchivioPrincipale.Width - lblArchivioPrincipale.Left - panelChiavi.Width) / 2

        ' Annulla is placed 20 units under the panel and right-aligned with the browse buttons,
        ' with Import 30 units to its left; the form's size is then taken from Annulla's bottom
        ' right corner plus margins.
        btnAnnulla.Top = panelChiavi.Top + panelChiavi.Height + 20 * MyGlobalScreen_Height_FattoreMoltiplicativo
        btnAnnulla.Left = btnArchivioPrincipale.Left + btnArchivioPrincipale.Width - btnAnnulla.Width

        btnImport.Top = btnAnnulla.Top
        btnImport.Left = btnAnnulla.Left - btnImport.Width - 30 * MyGlobalScreen_Width_FattoreMoltiplicativo

        Width = btnAnnulla.Left + btnAnnulla.Width + 20 * MyGlobalScreen_Width_FattoreMoltiplicativo
        Height = btnAnnulla.Top + btnAnnulla.Height + 45 * MyGlobalScreen_Height_FattoreMoltiplicativo

        ' A background is applied only when an image file is set in the options and it exists on
        ' disk.
        If ConfigurazioniSoftware.CurrentOptions.FileSfondo.Length > 0 AndAlso FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.CurrentOptions.FileSfondo) Then
            ' The images are read from the file's bytes, so the file is not kept open. The form
            ' and the panel each load their own copy.
            BackgroundImage = Image.FromStream(New MemoryStream(File.ReadAllBytes(ConfigurazioniSoftware.CurrentOptions.FileSfondo)))
            panelChiavi.BackgroundImage = Image.FromStream(New MemoryStream(File.ReadAllBytes(ConfigurazioniSoftware.CurrentOptions.FileSfondo)))
        End If

        ' Centering comes last, because it depends on the final Width and Height computed above.
        CenterToActiveScreen()

    End Sub

    ''' <summary>
    ''' Lets the user pick the main archive folder, checks that its structure file exists, and fills
    ''' the field tree and the structure dictionary from the file's typed rows.
    ''' </summary>
    Private Sub btnArchivioPrincipale_Click(sender As Object, e As EventArgs)
        With dlgFolder
            .Description = ConfigurazioniSoftware.DescrizioniInLingua(750)
            ' The dialog opens at the current choice if there is one, otherwise at the program's
            ' database folder.
            If txtArchivioPrincipale.Text.Trim.Length > 0 Then
                .SelectedPath = txtArchivioPrincipale.Text.Trim
            Else
                .SelectedPath = ConfigurazioniSoftware.PercorsoFilesDB
            End If
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                If .SelectedPath = String.Empty Then Exit Sub
                txtArchivioPrincipale.Text = .SelectedPath & "\"
                ' Both trees are emptied, so any keys chosen for the previous archive are dropped
                ' as well.
                tvwCampi.Nodes.Clear()
                tvwChiavi.Nodes.Clear()
                ' The field list is rebuilt from scratch so fields from a previously chosen main
                ' archive never mix with the new one, and the secondary archive, checked against
                ' the old list, has to be chosen again.
                collStrutturaCampi.Clear()
                txtArchivioSecondario.Text = String.Empty
                Dim strNomeDB As String = .SelectedPath
                ' The structure file sits in the parent folder and is named after the chosen
                ' folder; picking "D:\Dati\Clienti" looks for "D:\Dati\Clienti.xml".
                strNomeDB = Path.GetFileName(strNomeDB) & ".xml"
                If Not FunzioniFiles.File.TestaEsistenza(Path.GetDirectoryName(.SelectedPath) & "\" & strNomeDB) Then
                    ' If that file is missing, underscores are replaced with spaces and the path
                    ' is tried again, so "Vecchi_Clienti" can match "Vecchi Clienti.xml"; if both
                    ' are missing the choice is cleared and a warning is shown.
                    If Not FunzioniFiles.File.TestaEsistenza((Path.GetDirectoryName(.SelectedPath) & "\" & strNomeDB).Replace("_", " ")) Then
                        txtArchivioPrincipale.Text = String.Empty
                        MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(173), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    Else
                        strNomeDB = strNomeDB.Replace("_", " ")
                    End If
                End If
                Dim SourceSet As New System.Data.DataSet
                Dim SourceTable As New System.Data.DataTable
                ' Only the first table of the structure file is read, and its rows are expected to
                ' have Codice, Descrizione and Tipo columns.
                SourceSet.ReadXml(Path.GetDirectoryName(.SelectedPath) & "\" & strNomeDB)
                SourceTable = SourceSet.Tables(0)
                For Each Row As System.Data.DataRow In SourceTable.Rows
                    ' Rows with a null or blank Tipo are not treated as fields, so they appear in
                    ' neither the tree nor the dictionary.
                    If Row.Item("Tipo") IsNot DBNull.Value AndAlso Row.Item("Tipo").ToString.Trim.Length > 0 Then
                        tvwCampi.Nodes.Add(New MyTreeViewNodeCheck With {.Name = "C" & Row.Item("Codice").ToString.Trim, .Text = Row.Item("Descrizione").ToString.Trim})
                        ' A Codice that repeats among the typed rows would make Dictionary.Add
                        ' throw, so typed codes must be unique.
                        collStrutturaCampi.Add("C" & Row.Item("Codice").ToString.Trim, Row.Item("Tipo").ToString.Trim)
                    End If
                Next
                SourceSet.Dispose()
                SourceTable.Dispose()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Picks the secondary archive, finds its structure file with the same underscore fallback as
    ''' the main one, and keeps the path only when the structure matches the main archive's
    ''' dictionary.
    ''' </summary>
    Private Sub btnArchivioSecondario_Click(sender As Object, e As EventArgs)
        ' Without a main archive there is nothing to compare against, so the click is ignored.
        If txtArchivioPrincipale.Text.Trim.Length = 0 Then Exit Sub
        With dlgFolder
            .Description = ConfigurazioniSoftware.DescrizioniInLingua(751)
            If txtArchivioSecondario.Text.Trim.Length > 0 Then
                .SelectedPath = txtArchivioSecondario.Text.Trim
            Else
                .SelectedPath = ConfigurazioniSoftware.PercorsoFilesDB
            End If
            If .ShowDialog = Windows.Forms.DialogResult.OK Then
                If .SelectedPath = String.Empty Then Exit Sub
                txtArchivioSecondario.Text = .SelectedPath & "\"
                Dim strNomeDB As String = .SelectedPath
                strNomeDB = Path.GetFileName(strNomeDB) & ".xml"
                If Not FunzioniFiles.File.TestaEsistenza(Path.GetDirectoryName(.SelectedPath) & "\" & strNomeDB) Then
                    If Not FunzioniFiles.File.TestaEsistenza((Path.GetDirectoryName(.SelectedPath) & "\" & strNomeDB).Replace("_", " ")) Then
                        txtArchivioSecondario.Text = String.Empty
                        MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(173), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    Else
                        strNomeDB = strNomeDB.Replace("_", " ")
                    End If
                End If
                Dim SourceSet As New System.Data.DataSet
                Dim SourceTable As New System.Data.DataTable
                SourceSet.ReadXml(Path.GetDirectoryName(.SelectedPath) & "\" & strNomeDB)
                SourceTable = SourceSet.Tables(0)
                For Each Row As System.Data.DataRow In SourceTable.Rows
                    ' Every typed field of the secondary archive must exist in the main archive
                    ' with the same Tipo, and below the two must hold as many, so no main field is
                    ' missing from the secondary. On a mismatch the path is cleared, which makes
                    ' Import do nothing.
                    If Row.Item("Tipo") IsNot DBNull.Value AndAlso Row.Item("Tipo").ToString.Trim.Length > 0 AndAlso (Not collStrutturaCampi.ContainsKey("C" & Row.Item("Codice").ToString.Trim) OrElse Not collStrutturaCampi("C" & Row.Item("Codice").ToString.Trim) = Row.Item("Tipo").ToString.Trim) Then
                        txtArchivioSecondario.Text = String.Empty
                        MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(174), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit For
                    End If
                Next
                ' Rows whose Tipo is null give an empty string here, so this count uses the same
                ' rule as the loop above. For example, a main archive with 12 typed fields and a
                ' secondary with 11 matching ones is rejected at this step.
                If txtArchivioSecondario.Text.Length > 0 AndAlso SourceTable.Rows.Cast(Of DataRow).Count(Function(r) r("Tipo").ToString.Trim.Length > 0) <> collStrutturaCampi.Count Then
                    txtArchivioSecondario.Text = String.Empty
                    MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(174), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
                SourceSet.Dispose()
                SourceTable.Dispose()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Moves the selected field from tvwCampi to tvwChiavi by adding a clone to the target and then
    ''' removing the original.
    ''' </summary>
    Private Sub btnChiaveAggiungi_Click(sender As Object, e As EventArgs)
        ' The blank entry that stands in for an empty list is a plain node and is not moved.
        If TypeOf tvwCampi.SelectedNode IsNot MyTreeViewNodeCheck Then Exit Sub
        tvwChiavi.Nodes.Add(CType(tvwCampi.SelectedNode.Clone, MyTreeViewNodeCheck))
        ' When the field being moved is the last one, a blank node is added first, so tvwCampi is
        ' never left with no nodes at all. Otherwise a blank entry at the top of tvwChiavi is
        ' removed, because the list now holds a real key.
        If tvwCampi.Nodes.Count = 1 Then
            tvwCampi.Nodes.Add(String.Empty)
        ElseIf tvwChiavi.Nodes(0).Text = String.Empty Then
            tvwChiavi.Nodes.Item(0).Remove()
        End If
        ' Both selections are cleared, so the next click needs a fresh choice and cannot act on a
        ' node that has already been moved.
        tvwCampi.SelectedNode.Remove()
        tvwCampi.SelectedNode = Nothing
        tvwChiavi.SelectedNode = Nothing
    End Sub

    ''' <summary>
    ''' Mirrors the add button in the other direction, moving the selected key back to tvwCampi with
    ''' the same blank-node handling.
    ''' </summary>
    Private Sub btnChiaveRimuovi_Click(sender As Object, e As EventArgs)
        If TypeOf tvwChiavi.SelectedNode IsNot MyTreeViewNodeCheck Then Exit Sub
        tvwCampi.Nodes.Add(CType(tvwChiavi.SelectedNode.Clone, MyTreeViewNodeCheck))
        If tvwChiavi.Nodes.Count = 1 Then
            tvwChiavi.Nodes.Add(String.Empty)
        ElseIf tvwCampi.Nodes(0).Text = String.Empty Then
            tvwCampi.Nodes.Item(0).Remove()
        End If
        tvwChiavi.SelectedNode.Remove()
        tvwChiavi.SelectedNode = Nothing
        tvwCampi.SelectedNode = Nothing
    End Sub

    ''' <summary>
    ''' Appends every record of the secondary archive to the main one. New records are numbered from
    ''' the main archive's highest Codice, rolled over into new data files every RecordMAX records,
    ''' and their table and photo files are copied under the new codes.
    ''' </summary>
    Private Sub btnImport_Click(sender As Object, e As EventArgs)
        ' A failed structure check leaves the secondary path empty, so this test also stops an
        ' import between archives that do not match.
        If txtArchivioPrincipale.Text.Trim.Length = 0 OrElse txtArchivioSecondario.Text.Trim.Length = 0 Then Exit Sub
        Cursor = Cursors.WaitCursor
        Dim strArchivioPrincipale As String = txtArchivioPrincipale.Text.Trim
        Dim strArchivioSecondario As String = txtArchivioSecondario.Text.Trim
        Dim strNomeFile As String
        Dim strUltimoFile As String = String.Empty
        ' Finds the main archive's last data file by comparing the number after the leading "A".
        ' For example, A0000000002 and A0000000010 give A0000000010. Every file in the folder
        ' whose name starts with A must have only digits after it, or Long.Parse throws.
        For Each strFileName As String In Directory.GetFiles(strArchivioPrincipale)
            strNomeFile = Path.GetFileNameWithoutExtension(strFileName)
            If Mid(strNomeFile, 1, 1).ToUpper = "A" Then
                If strUltimoFile.Length = 0 OrElse Long.Parse(Mid(strNomeFile, 2)) > Long.Parse(Mid(strUltimoFile, 2)) Then strUltimoFile = strNomeFile
            End If
        Next
        Dim Set_Principale As New System.Data.DataSet
        Dim Set_Secondario As New System.Data.DataSet
        Dim dt_Principale As New System.Data.DataTable
        Dim dt_Secondario As New System.Data.DataTable
        ' The last data file is loaded so new rows can be added to it, and its schema is saved so
        ' each new file starts with the same columns.
        Set_Principale.ReadXml(strArchivioPrincipale & strUltimoFile & ".xml")
        dt_Principale = Set_Principale.Tables(0)
        dt_Principale.WriteXmlSchema(strArchivioPrincipale & "SchemaImport.xsd")
        ' Ultimo_Indice is the number of the file currently being filled, and is compared below
        ' with the file number each new code belongs to.
        Dim Ultimo_Indice As Long = Long.Parse(Mid(strUltimoFile, 2))
        ' The view sorts by Codice in descending order, so its first row holds the highest
        ' existing code, and numbering for the imported rows continues after it.
        Dim TempView As System.Data.DataView = New System.Data.DataView(dt_Principale, String.Empty, "Codice DESC", System.Data.DataViewRowState.CurrentRows)
        Dim Ultimo_Codice As Integer = CInt(TempView.Item(0).Row.Item("Codice"))
        TempView.Dispose()
        Dim array_files As String()
        array_files = Directory.GetFiles(strArchivioSecondario)
        ' Every secondary file whose name starts with A is imported, in the order
        ' Directory.GetFiles returns them.
        For Each strFileName As String In array_files
            strNomeFile = Path.GetFileNameWithoutExtension(strFileName)
            If Mid(strNomeFile, 1, 1).ToUpper = "A" Then
                dt_Secondario = New System.Data.DataTable
                Set_Secondario.ReadXml(strArchivioSecondario & strNomeFile & ".xml")
                dt_Secondario = Set_Secondario.Tables(0)
                Dim row_principale As System.Data.DataRow
                For Each row_secondario As System.Data.DataRow In dt_Secondario.Rows
                    ' Each imported row takes the next code, whatever code it had in the secondary
                    ' archive.
                    Ultimo_Codice += 1
                    ' A code belongs to file Ceiling(code / RecordMAX). With RecordMAX 1000, code
                    ' 1000 stays in file 1, while code 1001 gives 2. The finished file is then
                    ' written, and a new empty table is built from the saved schema.
                    If Ultimo_Indice <> Math.Ceiling(Ultimo_Codice / ConfigurazioniSoftware.RecordMAX) Then
                        ' The file name is "A" followed by Stringa_Destra applied to nine zeros
                        ' plus the index with length 10, and the schema is written inside the
                        ' file.
                        Set_Principale.WriteXml(strArchivioPrincipale & "\" & "A" & FunzioniStringhe.Stringa_Destra(FunzioniStringhe.String_Repeat("0", 9) & Ultimo_Indice.ToString, 10) & ".xml", System.Data.XmlWriteMode.WriteSchema)
                        dt_Principale.Dispose()
                        Set_Principale.Tables.Clear()
                        dt_Principale = New System.Data.DataTable
                        dt_Principale.ReadXmlSchema(strArchivioPrincipale & "SchemaImport.xsd")
                        Set_Principale.Tables.Add(dt_Principale)
                        Ultimo_Indice = Math.Ceiling(Ultimo_Codice / ConfigurazioniSoftware.RecordMAX)
                    End If
                    ' Each column of the main table is filled by name from the secondary row,
                    ' except Codice, which gets the new code. This relies on the secondary data
                    ' having every main column, which the structure checks are there to ensure.
                    row_principale = dt_Principale.NewRow
                    For Each dc_Col As DataColumn In row_secondario.Table.Columns
                        For i As Integer = 0 To dt_Principale.Columns.Count - 1
                            If dt_Principale.Columns(i).ColumnName.ToUpper = "CODICE" Then
                                row_principale.Item(dt_Principale.Columns(i).ColumnName) = Ultimo_Codice
                            Else
                                row_principale.Item(dt_Principale.Columns(i).ColumnName) = row_secondario.Item(dt_Principale.Columns(i).ColumnName)
                            End If
                        Next
                    Next
                    dt_Principale.Rows.Add(row_principale)
                    ' The related table files are matched by the suffix "_C" plus the old code,
                    ' ignoring case. Each is renamed with the new code, so "X_C7.xml" with new
                    ' code 1523 becomes "X_C1523.xml". File.Copy without overwrite throws if the
                    ' target name already exists.
                    For Each File_Tabelle As String In Directory.GetFiles(strArchivioSecondario & "Tabelle\")
                        Dim TableName As String = Path.GetFileName(File_Tabelle)
                        If TableName.ToUpper.EndsWith("_C" & row_secondario.Item("Codice").ToString.Trim & ".XML") Then
                            File.Copy(strArchivioSecondario & "Tabelle\" & TableName, strArchivioPrincipale & "Tabelle\" & TableName.Replace("_C" & row_secondario.Item("Codice").ToString.Trim, "_C" & row_principale.Item("Codice").ToString.Trim))
                        End If
                    Next
                    ' A record's photo file, Foto\<code>.xml, is copied under the new code when it
                    ' exists, for example 7.xml to 1523.xml.
                    If FunzioniFiles.File.TestaEsistenza(strArchivioSecondario & "Foto\" & row_secondario.Item("Codice").ToString.Trim & ".xml") Then File.Copy(strArchivioSecondario & "Foto\" & row_secondario.Item("Codice").ToString.Trim & ".xml", strArchivioPrincipale & "Foto\" & row_principale.Item("Codice").ToString.Trim & ".xml")
                Next
                dt_Secondario.Dispose()
                Set_Secondario.Tables.Clear()
                Set_Secondario.Dispose()
            End If
        Next

        ' Writes the table still being filled. When no rollover happened, this is the same file
        ' that was read at the start, now with the new rows added.
        Set_Principale.WriteXml(strArchivioPrincipale & "\" & "A" & FunzioniStringhe.Stringa_Destra(FunzioniStringhe.String_Repeat("0", 9) & Ultimo_Indice.ToString, 10) & ".xml", System.Data.XmlWriteMode.WriteSchema)
        dt_Principale.Dispose()

        ' The temporary schema is needed only while building tables, so it is deleted once all
        ' files are written.
        FunzioniFiles.File.Delete(strArchivioPrincipale & "SchemaImport.xsd")

        ' Copies the secondary Foto folder's non-XML files under their own names, skipping any
        ' that already exist in the main Foto folder, since these names are not renumbered.
        For Each strFileName As String In Directory.GetFiles(strArchivioSecondario & "Foto\")
            If Path.GetExtension(strFileName).ToUpper <> ".XML" AndAlso Not FunzioniFiles.File.TestaEsistenza(strArchivioPrincipale & "Foto\" & Path.GetFileName(strFileName)) Then File.Copy(strFileName, strArchivioPrincipale & "Foto\" & Path.GetFileName(strFileName))
        Next

        ' The wait cursor set at the start is restored only on this path, just before the form
        ' closes.
        Cursor = Cursors.Default
        Close()
    End Sub

End Class
