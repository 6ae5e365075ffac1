' Imports records into a catalogue archive from the XML files of a chosen folder, and ONIX feeds
' get special handling. Picking an archive fills the software-field trees and replays the setup
' saved in that archive's " Import.xml" file. Choosing a folder fills the XML-field tree from the
' first XML file found there. The user pairs software fields with XML fields, picks key fields and
' an add or overwrite mode, and can save this setup back to " Import.xml". Import loads the whole
' archive through Archivi, skips or replaces records whose key text already exists, numbers new
' records after the last code and saves every chunk table.
Imports Configurazioni

Public Class ImportFromXML
    Inherits MyForm
    Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
    Private ReadOnly lblArchivioPrincipale As New MyLabel
    Private ReadOnly lblArchivioSecondario As New MyLabel
    Private WithEvents cmbArchivioPrincipale As New MyComboBox()
    Private ReadOnly txtArchivioSecondario As New MyLabel
    Private WithEvents btnArchivioSecondario As New MyButton
    Private ReadOnly GestioneCataloghi As New Cataloghi
    Private ReadOnly GestioneCataloghiStruttura As New CataloghiStruttura
    Private ReadOnly collStrutturaCampi As New Dictionary(Of String, String)
    Private ReadOnly panelMappatura As New MyPanel
    Private ReadOnly lblCampiSoftware As New MyLabel
    Private ReadOnly lblCampiXML As New MyLabel
    Private WithEvents tvwCampiSoftware As New MyTreeViewCheck
    Private WithEvents tvwCampiXML As New MyTreeViewCheck
    Private WithEvents tvwCampiMappatura As New MyTreeViewCheck
    Private WithEvents btnMappaturaAggiungi As New MyButton
    Private WithEvents btnMappaturaRimuovi As New MyButton
    ''' <summary>
    ''' The node each mapping tree has highlighted, set by the NodeMouseClick handlers and read by
    ''' the mapping Add and Remove buttons. Nothing means no choice yet, and each pair is reset to
    ''' Nothing once a mapping uses or removes it.
    ''' </summary>
    Private CampoSoftwareSelected As MyTreeViewNodeCheck
    Private CampoXMLSelected As MyTreeViewNodeCheck
    Private CampoMappaturaSelected As MyTreeViewNodeCheck
    Private ReadOnly panelChiavi As New MyPanel
    Private ReadOnly lblCampi As New MyLabel
    Private ReadOnly lblChiavi As New MyLabel
    Private ReadOnly tvwCampi As New MyTreeViewCheck
    Private ReadOnly tvwChiavi As New MyTreeViewCheck
    Private WithEvents btnChiaveAggiungi As New MyButton
    Private WithEvents btnChiaveRimuovi As New MyButton
    Private ReadOnly panelFiltri As New MyPanel
    Private ReadOnly lblWhere As New MyLabel
    Private ReadOnly txtWhere As New MyTextBox
    Private ReadOnly optAggiungi As New MyRadioButton
    Private ReadOnly optSovrascrivi As New MyRadioButton
    Private WithEvents btnImportSave As New MyButton
    Private WithEvents btnImport As New MyButton
    Private WithEvents btnAnnulla As New MyButton
    Private WithEvents btnRiallineaIndici As New MyButton

    ''' <summary>
    ''' Pixels taken off the height of the field trees when the form would be taller than the
    ''' working area. It stays 0 until ConfiguraOggetti measures an overflow, and once it is nonzero
    ''' ConfiguraOggetti no longer recomputes it.
    ''' </summary>
    Private RiduzioneAlberi As Integer = 0

    ''' <summary>
    ''' Builds each control and adds it to the form or to one of its panels. The archive list is
    ''' bound only after that, and ConfiguraOggetti runs last, so every control exists before it is
    ''' measured.
    ''' </summary>
    Private Sub ImportFromXML_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Visible = False 'Così evita movimenti strani...

        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")
        Text = ConfigurazioniSoftware.DescrizioniInLingua(764)

        With lblArchivioPrincipale
            .IndiceDescrizione = 747
            .PosizioneRiga = 1
            .PosizioneColonna = 1
        End With
        Controls.Add(lblArchivioPrincipale)

        With cmbArchivioPrincipale
            .PosizioneRiga = lblArchivioPrincipale.PosizioneRiga
            .PosizioneColonna = lblArchivioPrincipale.PosizioneColonna + 1
            .DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList
            ' Pixel sizes across the form are multiplied by the global screen factor so the layout
            ' scales with the screen; a factor of 1.5 makes this combo 600 wide.
            .Width = 400 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        End With
        Controls.Add(cmbArchivioPrincipale)

        btnImportSave.IndiceDescrizione = 772
        Controls.Add(btnImportSave)

        With lblArchivioSecondario
            .IndiceDescrizione = 748
            .PosizioneRiga = lblArchivioPrincipale.PosizioneRiga + 1
            .PosizioneColonna = lblArchivioPrincipale.PosizioneColonna
        End With
        Controls.Add(lblArchivioSecondario)

        With txtArchivioSecondario
            .PosizioneRiga = lblArchivioSecondario.PosizioneRiga
            .PosizioneColonna = cmbArchivioPrincipale.PosizioneColonna
            .AutoSize = False
            .Text = String.Empty
            .Width = 500 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
            .BackgroundStyle.Border = DevComponents.DotNetBar.eStyleBorderType.Solid
        End With
        Controls.Add(txtArchivioSecondario)

        With btnArchivioSecondario
            .Height = 30 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo
            .Width = 30 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
            .Image = ConfigurazioniSoftware.imlStandard.Images("APRI")
        End With
        Controls.Add(btnArchivioSecondario)

        panelMappatura.PosizioneRiga = txtArchivioSecondario.PosizioneRiga + 1
        Controls.Add(panelMappatura)

        With lblCampiSoftware
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            .IndiceDescrizione = 765
        End With
        panelMappatura.Controls.Add(lblCampiSoftware)

        With tvwCampiSoftware
            .PosizioneRiga = lblCampiSoftware.PosizioneRiga + 1
            .PosizioneColonna = lblCampiSoftware.PosizioneColonna
            .ImageList = ConfigurazioniSoftware.imlCheck
            .Scrollable = True
        End With
        panelMappatura.Controls.Add(tvwCampiSoftware)

        btnMappaturaAggiungi.IndiceDescrizione = 767
        panelMappatura.Controls.Add(btnMappaturaAggiungi)

        btnMappaturaRimuovi.IndiceDescrizione = 768
        panelMappatura.Controls.Add(btnMappaturaRimuovi)

        With lblCampiXML
            .PosizioneRiga = 1
            .PosizioneColonna = 2
            .IndiceDescrizione = 766
        End With
        panelMappatura.Controls.Add(lblCampiXML)

        With tvwCampiXML
            .PosizioneRiga = lblCampiXML.PosizioneRiga + 1
            .PosizioneColonna = lblCampiXML.PosizioneColonna
            .Scrollable = True
            .ImageList = ConfigurazioniSoftware.imlCheck
        End With
        panelMappatura.Controls.Add(tvwCampiXML)

        ' This tree gets no row or column, so its place and size come entirely from
        ' ConfiguraOggetti, as for tvwChiavi and the mapping buttons.
        With tvwCampiMappatura
            .Scrollable = True
            .ImageList = ConfigurazioniSoftware.imlCheck
        End With
        panelMappatura.Controls.Add(tvwCampiMappatura)

        panelChiavi.PosizioneRiga = panelMappatura.PosizioneRiga + 1
        Controls.Add(panelChiavi)

        With lblCampi
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            .Text = ConfigurazioniSoftware.DescrizioniInLingua(752)
        End With
        panelChiavi.Controls.Add(lblCampi)

        With lblChiavi
            .PosizioneRiga = lblCampi.PosizioneRiga
            .Text = ConfigurazioniSoftware.DescrizioniInLingua(753)
        End With
        panelChiavi.Controls.Add(lblChiavi)

        With tvwCampi
            .PosizioneRiga = lblCampi.PosizioneRiga + 1
            .PosizioneColonna = lblCampi.PosizioneColonna
            .Scrollable = True
            .ImageList = ConfigurazioniSoftware.imlCheck
            .MaxVisibleNodes = 3
        End With
        panelChiavi.Controls.Add(tvwCampi)

        With tvwChiavi
            .Scrollable = True
            .ImageList = ConfigurazioniSoftware.imlCheck
        End With
        panelChiavi.Controls.Add(tvwChiavi)

        btnChiaveAggiungi.Image = ConfigurazioniSoftware.imlStandard.Images("AGGIUNGI")
        panelChiavi.Controls.Add(btnChiaveAggiungi)

        btnChiaveRimuovi.Image = ConfigurazioniSoftware.imlStandard.Images("RIMUOVI")
        panelChiavi.Controls.Add(btnChiaveRimuovi)

        ' Add mode is the default, so an import skips records whose key text already exists unless
        ' Sovrascrivi is chosen.
        With optAggiungi
            .PosizioneColonna = tvwCampi.PosizioneColonna + 1
            .Checked = True
            .IndiceDescrizione = 770
        End With
        panelChiavi.Controls.Add(optAggiungi)

        With optSovrascrivi
            .PosizioneColonna = tvwCampi.PosizioneColonna + 1
            .IndiceDescrizione = 771
        End With
        panelChiavi.Controls.Add(optSovrascrivi)

        panelFiltri.PosizioneRiga = panelChiavi.PosizioneRiga + 1
        Controls.Add(panelFiltri)

        With lblWhere
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            .Text = ConfigurazioniSoftware.DescrizioniInLingua(840)
        End With
        panelFiltri.Controls.Add(lblWhere)

        ' The text typed here becomes the DataView row filter for non-ONIX files in
        ' btnImport_Click, and it is saved as StrWhere in the import setup.
        With txtWhere
            .PosizioneRiga = lblWhere.PosizioneRiga
            .PosizioneColonna = 2
            .Definisci_MaxLenght(200)
        End With
        panelFiltri.Controls.Add(txtWhere)

        btnAnnulla.IndiceDescrizione = 9
        Controls.Add(btnAnnulla)

        btnRiallineaIndici.IndiceDescrizione = 841
        Controls.Add(btnRiallineaIndici)

        btnImport.IndiceDescrizione = 749
        Controls.Add(btnImport)

        ' Both catalogue helpers get the form's configuration before any of their methods is
        ' called below or in the selection handler.
        GestioneCataloghi.ConfigurazioniSoftware = ConfigurazioniSoftware
        GestioneCataloghiStruttura.ConfigurazioniSoftware = ConfigurazioniSoftware

        ' Each CatalogoClass shows as DescrizioneCompleta, and its Codice becomes SelectedValue,
        ' which the rest of the form uses as the archive code for paths and file names.
        Dim collzCat As List(Of CatalogoClass) = GestioneCataloghi.Load()

        With cmbArchivioPrincipale
            .ValueMember = "Codice"
            .DisplayMember = "DescrizioneCompleta"
            .DataSource = collzCat
            .SelectedIndex = 0
        End With

        ' Layout runs after all controls are added and configured because it reads their sizes and
        ' positions.
        ConfiguraOggetti()
    End Sub

    ''' <summary>
    ''' Disposes the two background images ConfiguraOggetti may load. Each is a separate Image, so
    ''' each is released once.
    ''' </summary>
    Private Sub ImportFromXML_Disposed(sender As Object, e As EventArgs) Handles MyBase.Disposed
        If BackgroundImage IsNot Nothing Then BackgroundImage.Dispose()
        If panelChiavi.BackgroundImage IsNot Nothing Then panelChiavi.BackgroundImage.Dispose()
    End Sub

    Private Sub btnAnnulla_Click(sender As Object, e As EventArgs) Handles btnAnnulla.Click

        Close()

    End Sub

    ''' <summary>
    ''' Sets pixel positions left to right and top to bottom, so each control is placed from ones
    ''' already placed, and then sizes the panels and the form around them. It may call itself once
    ''' with shorter trees when the form would overflow the screen.
    ''' </summary>
    Private Sub ConfiguraOggetti()
        Dim Posizione As Integer
        Dim LastPos As Integer

        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        With btnImportSave
            .Width = 150 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
            .Height = cmbArchivioPrincipale.Height
            ' Centres the button vertically on the combo; since the heights were just made equal,
            ' the offset here is 0.
            .Top = cmbArchivioPrincipale.Top + (cmbArchivioPrincipale.Height - .Height) / 2
            .Left = cmbArchivioPrincipale.Left + cmbArchivioPrincipale.Width + 5 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        End With
        With tvwCampiSoftware
            .Width = 250 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
            ' The tree height is 168 scaled, minus RiduzioneAlberi; with a factor of 1 and a
            ' reduction of 40 it is 128.
            .Height = CInt(168 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo) - RiduzioneAlberi
        End With
        ' The software tree is widened to its own label or to the XML label, whichever is wider,
        ' because tvwCampiXML copies this width below.
        If lblCampiSoftware.Width > tvwCampiSoftware.Width Then
            tvwCampiSoftware.Width = lblCampiSoftware.Width
        End If
        If lblCampiXML.Width > tvwCampiSoftware.Width Then
            tvwCampiSoftware.Width = lblCampiXML.Width
        End If

        With btnMappaturaAggiungi
            .Top = tvwCampiSoftware.Top
            .Left = tvwCampiSoftware.Left + tvwCampiSoftware.Width + 5 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        End With
        With btnMappaturaRimuovi
            ' Bottom-aligned with the tree, so Aggiungi and Rimuovi mark the top and bottom of the
            ' tree's height.
            .Top = tvwCampiSoftware.Top + tvwCampiSoftware.Height - .Height
            .Left = btnMappaturaAggiungi.Left
        End With

        lblCampiXML.Left = btnMappaturaAggiungi.Left + btnMappaturaAggiungi.Width + 5 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        With tvwCampiXML
            .Top = tvwCampiSoftware.Top
            .Left = lblCampiXML.Left
            .Width = tvwCampiSoftware.Width
            .Height = tvwCampiSoftware.Height
        End With

        With tvwCampiMappatura
            .Top = tvwCampiSoftware.Top + tvwCampiSoftware.Height + 5 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo
            .Left = tvwCampiSoftware.Left
            ' The mapping tree spans from the left edge of the software tree to the right edge of
            ' the XML tree, sitting under both with their shared height.
            .Width = tvwCampiXML.Left + tvwCampiXML.Width - tvwCampiSoftware.Left
            .Height = tvwCampiSoftware.Height
        End With

        ' Adding tvwCampiSoftware.Left once more leaves a right margin equal to the left one.
        panelMappatura.Width = tvwCampiXML.Left + tvwCampiXML.Width + tvwCampiSoftware.Left
        panelMappatura.Height = tvwCampiMappatura.Top + tvwCampiMappatura.Height + 10 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo

        panelChiavi.Top = panelMappatura.Top + panelMappatura.Height + 5 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo

        tvwCampi.Width = 250 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        If lblCampi.Width > tvwCampi.Width Then
            tvwCampi.Width = lblCampi.Width
        End If
        If lblChiavi.Width > tvwCampi.Width Then
            tvwCampi.Width = lblChiavi.Width
        End If

        With btnChiaveAggiungi
            .Top = tvwCampi.Top
            .Left = tvwCampi.Left + tvwCampi.Width + 5 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
            ' Square button: its width is set to its height.
            .Width = .Height
        End With
        With btnChiaveRimuovi
            .Top = btnChiaveAggiungi.Top + btnChiaveAggiungi.Height + 5 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
            .Left = btnChiaveAggiungi.Left
            .Width = btnChiaveAggiungi.Width
        End With
        If panelChiavi.Height < btnChiaveRimuovi.Top + btnChiaveRimuovi.Height + 5 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo Then
            panelChiavi.Height = btnChiaveRimuovi.Top + btnChiaveRimuovi.Height + 5 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo
        End If

        lblChiavi.Left = btnChiaveAggiungi.Left + btnChiaveAggiungi.Width + 5 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        With tvwChiavi
            .Top = tvwCampi.Top
            .Left = lblChiavi.Left
            .Width = tvwCampi.Width
            .Height = tvwCampi.Height
        End With

        optAggiungi.Left = tvwChiavi.Left + tvwChiavi.Width + 10 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        optAggiungi.Top = btnChiaveAggiungi.Top
        optSovrascrivi.Left = optAggiungi.Left
        optSovrascrivi.Top = btnChiaveRimuovi.Top

        ' The two options can differ in width, so the wider one sets the right edge of
        ' panelChiavi.
        Dim lastPosPulsanti As Integer = optAggiungi.Left + optAggiungi.Width
        If optSovrascrivi.Left + optSovrascrivi.Width > lastPosPulsanti Then lastPosPulsanti = optSovrascrivi.Left + optSovrascrivi.Width

        panelChiavi.Width = tvwCampi.Left + lastPosPulsanti
        ' The panel height follows the key trees plus a scaled margin of 10.
        panelChiavi.Height = tvwCampi.Top + tvwCampi.Height + 10 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo

        btnArchivioSecondario.Top = txtArchivioSecondario.Top + (txtArchivioSecondario.Height - btnArchivioSecondario.Height) / 2
        btnArchivioSecondario.Left = txtArchivioSecondario.Left + txtArchivioSecondario.Width + 10 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo

        ' Half of what is left after the panel width is taken from the span between
        ' lblArchivioPrincipale and the right edge of the browse button. With a right edge of 800,
        ' a label at 10 and a panel 600 wide, Left is 95.
        panelMappatura.Left = (btnArchivioSecondario.Left + btnArchivioSecondario.Width - lblArchivioPrincipale.Left - panelMappatura.Width) / 2

        panelChiavi.Left = lblArchivioPrincipale.Left
        ' Posizione ends as the rightmost edge of the browse button and panelChiavi. Annulla is
        ' right-aligned to it, and the form width follows from Annulla.
        Posizione = btnArchivioSecondario.Left + btnArchivioSecondario.Width
        LastPos = panelChiavi.Left + panelChiavi.Width
        If LastPos > Posizione Then Posizione = LastPos

        panelFiltri.Top = panelChiavi.Top + panelChiavi.Height + 5 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo
        panelFiltri.Left = panelChiavi.Left
        panelFiltri.Width = panelChiavi.Width
        ' txtWhere fills the filter panel from its own Left to 10 pixels before the panel's right
        ' edge.
        txtWhere.Width = panelFiltri.Width - txtWhere.Left - 10

        btnAnnulla.Top = panelFiltri.Top + panelFiltri.Height + 10 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo
        btnAnnulla.Left = Posizione - btnAnnulla.Width
        btnImport.Top = btnAnnulla.Top
        ' Importa sits left of Annulla with a scaled gap of 30, and Riallinea sits at the left
        ' edge of the filter panel on the same row.
        btnImport.Left = btnAnnulla.Left - btnImport.Width - 30 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo

        btnRiallineaIndici.Width = 120 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        btnRiallineaIndici.Top = btnAnnulla.Top
        btnRiallineaIndici.Left = panelFiltri.Left

        Width = btnAnnulla.Left + btnAnnulla.Width + 20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        Dim Altezza As Integer = btnAnnulla.Top + btnAnnulla.Height + 40 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo
        Height = Altezza
        ' The XML tree and the mapping tree both copy tvwCampiSoftware's height, so taking half
        ' the overflow from it removes the whole overflow. An overflow of 150 gives 75, and a tree
        ' of 168 drops to 93. The cap keeps at least 60 pixels of tree. Because RiduzioneAlberi is
        ' then nonzero, the recursive call skips this block and goes on to the background and
        ' centring.
        If RiduzioneAlberi = 0 Then
            If Me.HeightOverWorkingArea(Altezza) > 0 Then
                RiduzioneAlberi = Math.Max(0, Math.Min(CInt(Math.Ceiling(Me.HeightOverWorkingArea(Altezza) / 2)), tvwCampiSoftware.Height - 60))
                If RiduzioneAlberi > 0 Then
                    ConfiguraOggetti()
                    Exit Sub
                End If
            End If
        End If

        ' The optional background file is read into memory so the Image holds no open handle on
        ' it. The form and panelChiavi each get their own Image, which the Disposed handler
        ' releases.
        If ConfigurazioniSoftware.CurrentOptions.FileSfondo.Length > 0 AndAlso FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.CurrentOptions.FileSfondo) Then
            BackgroundImage = Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(ConfigurazioniSoftware.CurrentOptions.FileSfondo)))
            panelChiavi.BackgroundImage = Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(ConfigurazioniSoftware.CurrentOptions.FileSfondo)))
        End If

        CenterToActiveScreen()

    End Sub

    ''' <summary>
    ''' Asks for the folder holding the XML files, starting at the drive root of the database path.
    ''' It stores the folder with a trailing backslash, as shown to the user and as
    ''' btnImportSave_Click saves it, and rebuilds the XML tree from it.
    ''' </summary>
    Private Sub btnArchivioSecondario_Click(sender As Object, e As EventArgs) Handles btnArchivioSecondario.Click

        Dim SelezioneCartella As FolderBrowserDialog
        SelezioneCartella = New FolderBrowserDialog()
        SelezioneCartella.Description = ConfigurazioniSoftware.DescrizioniInLingua(769)
        SelezioneCartella.SelectedPath = IO.Directory.GetDirectoryRoot(ConfigurazioniSoftware.PercorsoFilesDB)

        If SelezioneCartella.ShowDialog() = DialogResult.OK Then
            ' The wait cursor is reset inside GenerateTreeXml once an XML file has been read.
            Cursor = Cursors.WaitCursor

            txtArchivioSecondario.Text = SelezioneCartella.SelectedPath & "\"
            GenerateTreeXml()
        End If
        SelezioneCartella = Nothing
    End Sub

    ''' <summary>
    ''' Fills tvwCampiXML from the first .xml file the folder lists and ignores the others, although
    ''' btnImport_Click later applies the same mapping to every .xml file there. Each node's Tag is
    ''' Table§Column, optionally followed by #filter. Mappings save this text and the import splits
    ''' it apart again.
    ''' </summary>
    Private Sub GenerateTreeXml()
        If FunzioniFiles.Directory.TestaEsistenza(txtArchivioSecondario.Text) Then

            For Each StrFile In IO.Directory.GetFiles(txtArchivioSecondario.Text)

                If IO.Path.GetExtension(StrFile).ToLower = ".xml" Then
                    ' A new XML tree makes the current mappings and key list stale, so they are
                    ' cleared before any node is added.
                    MappaturaClear()

                    Dim DsXml As New DataSet
                    ' ReadXml infers one DataTable per repeated or nested element and links them
                    ' with DataRelations, which RigheDelProdotto walks during the import.
                    DsXml.ReadXml(StrFile)
                    tvwCampiXML.Visible = False
                    tvwCampiXML.Nodes.Clear()

                    ' DataSetName is the root element's name, so this branch runs for feeds whose
                    ' root is ONIXMessage in any letter case.
                    If DsXml.DataSetName.ToLower = "onixmessage" Then

                        For Each DataTab As DataTable In DsXml.Tables

                            Select Case DataTab.TableName.ToLower
                                ' The header table offers no fields at all.
                                Case "header"

                                Case "productidentifier"

                                    For Each col As DataColumn In DataTab.Columns
                                        Select Case col.ColumnName.ToLower
                                            ' IDValue is offered only together with the filter
                                            ' ProductIDType = '15', so the import reads only
                                            ' identifiers of that type.
                                            Case "idvalue"
                                                Dim oNode As New MyTreeViewNodeCheck()

                                                oNode.Tag = DataTab.TableName & "§" & col.ColumnName & "#ProductIDType = '15'"
                                                oNode.Text = col.ColumnName
                                                tvwCampiXML.Nodes.Add(oNode)
                                            Case Else
                                                Dim oNode As New MyTreeViewNodeCheck()

                                                oNode.Tag = DataTab.TableName & "§" & col.ColumnName
                                                oNode.Text = col.ColumnName
                                                tvwCampiXML.Nodes.Add(oNode)
                                        End Select
                                    Next

                                Case "contributor"

                                    For Each col As DataColumn In DataTab.Columns
                                        Select Case col.ColumnName.ToLower
                                            ' ContributorRole is not offered by itself. Instead
                                            ' each name column appears twice, filtered on role A01
                                            ' and shown as Autore, and filtered on B06 and shown
                                            ' as Traduttore.
                                            Case "contributorrole"
                                            Case "personname", "personnameinverted"
                                                Dim oNode As New MyTreeViewNodeCheck()
                                                oNode.Tag = DataTab.TableName & "§" & col.ColumnName & "#contributorrole = 'A01'"
                                                oNode.Text = col.ColumnName & " (Autore)"
                                                tvwCampiXML.Nodes.Add(oNode)

                                                oNode = New MyTreeViewNodeCheck()
                                                oNode.Tag = DataTab.TableName & "§" & col.ColumnName & "#contributorrole = 'B06'"
                                                oNode.Text = col.ColumnName & " (Traduttore)"
                                                tvwCampiXML.Nodes.Add(oNode)
                                            Case Else
                                                Dim oNode As New MyTreeViewNodeCheck()
                                                oNode.Tag = DataTab.TableName & "§" & col.ColumnName
                                                oNode.Text = col.ColumnName
                                                tvwCampiXML.Nodes.Add(oNode)
                                        End Select
                                    Next

                                Case Else
                                    For Each col As DataColumn In DataTab.Columns
                                        Select Case col.ColumnName.ToLower
                                            ' Product_Id is the column ReadXml's inferred schema
                                            ' adds to link nested tables, not feed content, so it
                                            ' is left out here.
                                            Case "product_id"

                                            Case Else
                                                Dim oNode As New MyTreeViewNodeCheck()

                                                oNode.Tag = DataTab.TableName & "§" & col.ColumnName
                                                oNode.Text = col.ColumnName
                                                tvwCampiXML.Nodes.Add(oNode)
                                        End Select
                                    Next
                            End Select
                        Next

                    Else
                        ' Any other XML offers every column of every table, with no filters.
                        For Each DataTab As DataTable In DsXml.Tables
                            For Each col As DataColumn In DataTab.Columns
                                Dim oNode As New MyTreeViewNodeCheck()

                                oNode.Tag = DataTab.TableName & "§" & col.ColumnName
                                oNode.Text = col.ColumnName
                                tvwCampiXML.Nodes.Add(oNode)
                            Next
                        Next
                    End If

                    DsXml.Dispose()

                    tvwCampiXML.Visible = True
                    Cursor = Cursors.Default
                    ' Only the first .xml file is read; the loop ends here.
                    Exit Sub
                End If

            Next
        End If
    End Sub

    Private Sub btnChiaveAggiungi_Click(sender As Object, e As EventArgs) Handles btnChiaveAggiungi.Click

        ' Moves the selected field from the candidate list to the key list. A node with empty text
        ' stands in for a list that would otherwise be empty. It is added to tvwCampi when the
        ' last field leaves it, and it is removed from the head of tvwChiavi once a real key
        ' arrives while tvwCampi still holds other fields. That node is a plain TreeNode, so it is
        ' never moved, and the loops over the keys pass it by.
        If TypeOf tvwCampi.SelectedNode Is MyTreeViewNodeCheck Then
            tvwChiavi.Nodes.Add(CType(tvwCampi.SelectedNode.Clone, MyTreeViewNodeCheck))

            If tvwCampi.Nodes.Count = 1 Then
                tvwCampi.Nodes.Add(String.Empty)
            Else
                If tvwChiavi.Nodes(0).Text = String.Empty Then tvwChiavi.Nodes(0).Remove()
            End If

            tvwCampi.SelectedNode.Remove()
            tvwCampi.SelectedNode = Nothing
            tvwChiavi.SelectedNode = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Mirror of btnChiaveAggiungi_Click: it moves the selected key back to tvwCampi with the same
    ''' empty placeholder handling, the two lists swapped.
    ''' </summary>
    Private Sub btnChiaveRimuovi_Click(sender As Object, e As EventArgs) Handles btnChiaveRimuovi.Click

        If TypeOf tvwChiavi.SelectedNode Is MyTreeViewNodeCheck Then
            tvwCampi.Nodes.Add(CType(tvwChiavi.SelectedNode.Clone, MyTreeViewNodeCheck))

            If tvwChiavi.Nodes.Count = 1 Then
                tvwChiavi.Nodes.Add(String.Empty)
            Else
                If tvwCampi.Nodes(0).Text = String.Empty Then tvwCampi.Nodes(0).Remove()
            End If

            tvwChiavi.SelectedNode.Remove()
            tvwChiavi.SelectedNode = Nothing
            tvwCampi.SelectedNode = Nothing
        End If

    End Sub

    Private Sub cmbArchivioPrincipale_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbArchivioPrincipale.SelectedIndexChanged
        'Configuro la mappatura del file xml dell'import
        'Ogni volta ridefinisco la mappatura

        Dim lstCampi As List(Of CampoClass) = GestioneCataloghiStruttura.Load(cmbArchivioPrincipale.SelectedValue.ToString)

        ' The trees are hidden while they are refilled. Each field gets two separate nodes with
        ' the same Tag, its Codice, because a node can belong to one tree only. Archive columns
        ' are named C plus that code, which the save and import code relies on.
        tvwCampi.Visible = False
        tvwCampiSoftware.Visible = False
        MappaturaClear()

        tvwCampi.Nodes.Clear()
        tvwCampiSoftware.Nodes.Clear()

        ' FOTO is offered only for catalogues with photos, and only for mapping: tvwCampi never
        ' receives it, so it cannot be a key.
        If GestioneCataloghi.GetCatalogo(cmbArchivioPrincipale.SelectedValue.ToString).HasFoto Then
            Dim oNode As New MyTreeViewNodeCheck()
            oNode.Tag = "FOTO"
            oNode.Text = "FOTO"
            tvwCampiSoftware.Nodes.Add(oNode)
        End If

        For Each oCampi In lstCampi
            Dim oNode As New MyTreeViewNodeCheck()
            oNode.Tag = oCampi.Codice
            oNode.Text = oCampi.Descrizione
            tvwCampi.Nodes.Add(oNode)

            oNode = New MyTreeViewNodeCheck()
            oNode.Tag = oCampi.Codice
            oNode.Text = oCampi.Descrizione
            tvwCampiSoftware.Nodes.Add(oNode)
        Next

        ' A saved setup for this archive, if there is one, is replayed onto the freshly filled
        ' trees.
        MappaturaLoad()

        tvwCampi.Visible = True
        tvwCampiSoftware.Visible = True
    End Sub

    Private Sub MappaturaClear()
        CampoSoftwareSelected = Nothing
        CampoXMLSelected = Nothing
        CampoMappaturaSelected = Nothing

        tvwCampiMappatura.Nodes.Clear()
        tvwChiavi.Nodes.Clear()
    End Sub

    ''' <summary>
    ''' Replays the setup btnImportSave_Click writes to PercorsoFilesDB plus archive code plus "
    ''' Import.xml". It sets the selections and calls the same click handlers a user would. A saved
    ''' field, pair or key whose node is not in the current trees is dropped.
    ''' </summary>
    Private Sub MappaturaLoad()

        If FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesDB & cmbArchivioPrincipale.SelectedValue.ToString & " Import.xml") Then
            Dim Ds As New DataSet
            Ds.ReadXml(ConfigurazioniSoftware.PercorsoFilesDB & cmbArchivioPrincipale.SelectedValue.ToString & " Import.xml")

            Dim dtHeader As New DataTable
            Dim dtFields As New DataTable
            Dim dtKeys As New DataTable

            dtHeader = Ds.Tables("Header")
            ' Header has one row. Its folder must be in txtArchivioSecondario before
            ' GenerateTreeXml reads that folder, and StrWhere is read only when the column exists.
            txtArchivioSecondario.Text = dtHeader.Rows(0)("PercorsoDatiImport").ToString
            If dtHeader.Columns.Contains("StrWhere") Then
                txtWhere.Text = dtHeader.Rows(0)("StrWhere").ToString
            End If


            ' GenerateTreeXml clears mappings and keys, so it has to run before they are restored.
            ' The Fields rows are then matched against the XML tree it builds.
            GenerateTreeXml()

            dtFields = Ds.Tables("Fields")
            For Each dRow As DataRow In dtFields.Rows
                Dim Trovato As Boolean = False

                For Each oNode As MyTreeViewNodeCheck In tvwCampiSoftware.Nodes
                    ' Saved software fields carry the C prefix: C7 matches the node with Tag 7,
                    ' and FOTO was saved as CFOTO.
                    If "C" & oNode.Tag.ToString = dRow("CampoSoftware").ToString Then
                        CampoSoftwareSelected = oNode
                        Trovato = True
                        Exit For
                    End If
                Next
                If Trovato Then
                    Trovato = False
                    For Each oNode As MyTreeViewNodeCheck In tvwCampiXML.Nodes
                        If oNode.Tag.ToString = dRow("CampoXml").ToString Then
                            CampoXMLSelected = oNode
                            Trovato = True
                            Exit For
                        End If
                    Next
                End If
                If Trovato Then
                    ' The click handler reads CampoSoftwareSelected and CampoXMLSelected, moves
                    ' both nodes into the mapping and clears them. It is reached only when both
                    ' sides were found.
                    btnMappaturaAggiungi_Click(Nothing, Nothing)
                End If

            Next

            dtKeys = Ds.Tables("Keys")
            For Each dRow As DataRow In dtKeys.Rows
                For Each oNode As MyTreeViewNodeCheck In tvwCampi.Nodes
                    If "C" & oNode.Tag.ToString = dRow("CampoChiave").ToString Then
                        ' Selecting the node first lets btnChiaveAggiungi_Click move it exactly as
                        ' a user's click would, placeholder handling included.
                        tvwCampi.SelectedNode = oNode
                        btnChiaveAggiungi_Click(Nothing, Nothing)
                        Exit For
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Highlights the clicked node and restores the colours of the one chosen before. The choice is
    ''' kept in a field because the mapping buttons act on it, not on the tree's SelectedNode.
    ''' </summary>
    Private Sub tvwCampiSoftware_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvwCampiSoftware.NodeMouseClick

        If CampoSoftwareSelected IsNot Nothing Then
            CampoSoftwareSelected.BackColor = Color.White
            CampoSoftwareSelected.ForeColor = Color.Black
        End If

        e.Node.BackColor = Color.DarkBlue
        e.Node.ForeColor = Color.White

        CampoSoftwareSelected = CType(e.Node, MyTreeViewNodeCheck)

    End Sub

    Private Sub tvwCampiXML_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvwCampiXML.NodeMouseClick
        If CampoXMLSelected IsNot Nothing Then
            CampoXMLSelected.BackColor = Color.White
            CampoXMLSelected.ForeColor = Color.Black
        End If

        e.Node.BackColor = Color.DarkBlue
        e.Node.ForeColor = Color.White

        CampoXMLSelected = CType(e.Node, MyTreeViewNodeCheck)
    End Sub

    ''' <summary>
    ''' The node chosen here is what btnMappaturaRimuovi_Click splits back into its two fields.
    ''' </summary>
    Private Sub tvwCampiMappatura_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvwCampiMappatura.NodeMouseClick
        If CampoMappaturaSelected IsNot Nothing Then
            CampoMappaturaSelected.BackColor = Color.White
            CampoMappaturaSelected.ForeColor = Color.Black
        End If

        e.Node.BackColor = Color.DarkBlue
        e.Node.ForeColor = Color.White

        CampoMappaturaSelected = CType(e.Node, MyTreeViewNodeCheck)
    End Sub

    ''' <summary>
    ''' Pairs the chosen fields into one mapping node with Tag softwareTag,xmlTag, for example
    ''' 7,Product§RecordReference, and text like Titolo - RecordReference. Both source nodes leave
    ''' their trees, so a field can be in one pair only until that pair is removed.
    ''' </summary>
    Private Sub btnMappaturaAggiungi_Click(sender As Object, e As EventArgs) Handles btnMappaturaAggiungi.Click
        If CampoSoftwareSelected IsNot Nothing AndAlso CampoXMLSelected IsNot Nothing Then
            Dim oNode As New MyTreeViewNodeCheck
            oNode.Tag = CampoSoftwareSelected.Tag.ToString & "," & CampoXMLSelected.Tag.ToString
            oNode.Text = CampoSoftwareSelected.Text & " - " & CampoXMLSelected.Text
            tvwCampiMappatura.Nodes.Add(oNode)

            tvwCampiSoftware.Nodes.Remove(CampoSoftwareSelected)
            tvwCampiXML.Nodes.Remove(CampoXMLSelected)

            CampoSoftwareSelected = Nothing
            CampoXMLSelected = Nothing
        End If
    End Sub

    Private Sub btnMappaturaRimuovi_Click(sender As Object, e As EventArgs) Handles btnMappaturaRimuovi.Click
        If CampoMappaturaSelected IsNot Nothing Then
            Dim oNode As New MyTreeViewNodeCheck
            ' The Tag and the text are split back at the comma and the hyphen
            ' btnMappaturaAggiungi_Click put in. The rebuilt nodes go to the end of their trees,
            ' not back to their former places.
            oNode.Tag = CampoMappaturaSelected.Tag.ToString.Split(",")(0)
            oNode.Text = CampoMappaturaSelected.Text.Split("-")(0).Trim
            tvwCampiSoftware.Nodes.Add(oNode)

            oNode = New MyTreeViewNodeCheck
            oNode.Tag = CampoMappaturaSelected.Tag.ToString.Split(",")(1)
            oNode.Text = CampoMappaturaSelected.Text.Split("-")(1).Trim
            tvwCampiXML.Nodes.Add(oNode)

            tvwCampiMappatura.Nodes.Remove(CampoMappaturaSelected)

            CampoMappaturaSelected = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Saves the setup as a DataSet with schema, in the file MappaturaLoad reads. Header holds one
    ''' row with folder and filter, Fields holds one row per mapping and Keys one row per key.
    ''' </summary>
    Private Sub btnImportSave_Click(sender As Object, e As EventArgs) Handles btnImportSave.Click

        ' Nothing is saved unless an archive and a source folder are both set.
        If cmbArchivioPrincipale.Text.Trim.Length = 0 OrElse txtArchivioSecondario.Text.Trim.Length = 0 Then Exit Sub
        Cursor = Cursors.WaitCursor

        Dim StrArchivio As String = cmbArchivioPrincipale.SelectedValue.ToString

        Dim ds As New DataSet
        Dim dt As New DataTable

        Dim dtFields As New DataTable
        Dim dtChiavi As New DataTable

        dt.TableName = "Header"
        With dt
            .Columns.Add("PercorsoDatiImport", GetType(String))
            .Columns.Add("StrWhere", GetType(String))
            Dim dr As DataRow = .Rows.Add()
            dr("PercorsoDatiImport") = txtArchivioSecondario.Text
            dr("StrWhere") = txtWhere.Text.ToString.Trim
        End With

        ds.Tables.Add(dt)

        dtFields.TableName = "Fields"
        With dtFields
            .Columns.Add("CampoSoftware", GetType(String))
            .Columns.Add("CampoXml", GetType(String))
            For Each oNode As MyTreeViewNodeCheck In tvwCampiMappatura.Nodes
                Dim dr As DataRow = .Rows.Add()
                ' Software fields are stored with the C prefix that archive column names use, so
                ' Tag 7 becomes C7 and FOTO becomes CFOTO.
                dr("CampoSoftware") = "C" & oNode.Tag.ToString.Split(",")(0)
                dr("CampoXml") = oNode.Tag.ToString.Split(",")(1)
            Next
        End With
        ds.Tables.Add(dtFields)

        dtChiavi.TableName = "Keys"
        With dtChiavi
            .Columns.Add("CampoChiave", GetType(String))
            ' OfType skips the empty placeholder node, which is a plain TreeNode and has no field
            ' code.
            For Each oNode As MyTreeViewNodeCheck In tvwChiavi.Nodes.OfType(Of MyTreeViewNodeCheck)
                Dim dr As DataRow = .Rows.Add()
                dr("CampoChiave") = "C" & oNode.Tag.ToString
            Next
        End With
        ds.Tables.Add(dtChiavi)

        ds.WriteXml(ConfigurazioniSoftware.PercorsoFilesDB & StrArchivio & " Import.xml", XmlWriteMode.WriteSchema)

        Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Renumbers Codice from 1, in the current order of the full archive, with the files named by
    ''' the code, and rewrites the records into chunk tables of RecordMAX rows each.
    ''' </summary>
    Private Sub btnRiallineaIndici_Click(sender As Object, e As EventArgs) Handles btnRiallineaIndici.Click
        Cursor = Cursors.WaitCursor

        Dim StrArchivio As String = cmbArchivioPrincipale.SelectedValue.ToString
        Dim Percorso As String = GestioneCataloghi.GetPath(StrArchivio)
        Dim NomeFile As String
        Dim LastFile As String = String.Empty

        ' LastFile ends as the file named A followed by the highest number. The numbers are
        ' compared as Long, so A10 beats A9 even though it sorts before it as text.
        For Each StrFile In IO.Directory.GetFiles(Percorso)
            NomeFile = IO.Path.GetFileNameWithoutExtension(StrFile)
            If Mid(NomeFile, 1, 1).ToUpper = "A" Then
                If LastFile.Length = 0 OrElse Long.Parse(Mid(NomeFile, 2)) > Long.Parse(Mid(LastFile, 2)) Then
                    LastFile = NomeFile
                End If
            End If
        Next

        Dim oArchivi As New Configurazioni.Archivi
        oArchivi.ConfigurazioniSoftware = ConfigurazioniSoftware

        oArchivi.GeneraStrutturaTabella(StrArchivio)
        oArchivi.GeneraArchivioCompleto(StrArchivio)

        Dim MyDt As New DataTable
        ' dtGestioneGlobale, read right after those two calls, is the whole archive that the loop
        ' below renumbers.
        MyDt = oArchivi.dtGestioneGlobale
        MyDt.TableName = "ArchivioCompleto"

        MyDt.WriteXmlSchema(Percorso & "SchemaImport.xsd")

        Dim Indice As Integer = 1
        Dim IndiceTabella As Integer = 1
        ' Chunk 1 is emptied before the rows are copied back in their new numbering.
        oArchivi.Gestione_List(IndiceTabella).Rows.Clear()

        For Each oDataRow As DataRow In MyDt.Rows
            ' The record's detail tables (Tabelle\T08_C7.xml) and photo list (Foto\7.xml) are
            ' named by its code, so they take the new code too. The rows come in Codice order, so a
            ' file already under the new, lower code belongs to a record moved before or to none.
            Dim Vecchio As String = oDataRow("Codice").ToString & ".xml"
            For Each StrFile In If(FunzioniFiles.Directory.TestaEsistenza(Percorso & "\Tabelle"), IO.Directory.GetFiles(Percorso & "\Tabelle", "*_C" & Vecchio), New String() {}).Append(Percorso & "\Foto\" & Vecchio)
                ' For Vecchio 57.xml and Indice 12, ...\Tabelle\T08_C57.xml becomes
                ' ...\Tabelle\T08_C12.xml: the last 6 characters, the length of Vecchio, are
                ' replaced.
                Dim Nuovo As String = StrFile.Substring(0, StrFile.Length - Vecchio.Length) & Indice & ".xml"
                ' Files whose code does not change are left alone. The Foto path is appended
                ' whether or not the file exists, so it is moved only when present. Any file
                ' already at the target is deleted first because IO.File.Move fails when the
                ' destination exists.
                If StrFile <> Nuovo AndAlso IO.File.Exists(StrFile) Then
                    FunzioniFiles.File.Delete(Nuovo)
                    IO.File.Move(StrFile, Nuovo)
                End If
            Next
            ' Codice changes only after its old value has named the files to move.
            oDataRow("Codice") = Indice

            ' With RecordMAX = 1000, the 1001st row gets Indice 1001, and Ceiling(1.001) = 2 is
            ' greater than 1. So chunk 1 is saved and chunk 2 begins.
            If Math.Ceiling(Indice / ConfigurazioniSoftware.RecordMAX) > IndiceTabella Then
                oArchivi.SaveTable(StrArchivio, oArchivi.Gestione_List(IndiceTabella))
                IndiceTabella += 1
                oArchivi.Gestione_List(IndiceTabella).Rows.Clear()
            End If

            ' ImportRow copies the row into the current chunk, carrying its new Codice.
            oArchivi.Gestione_List(IndiceTabella).ImportRow(oDataRow)

            Indice += 1
        Next
        ' The last chunk, which may be only partly full, is saved after the loop.
        oArchivi.SaveTable(StrArchivio, oArchivi.Gestione_List(IndiceTabella))

        ' Files named A followed by a number above the new last chunk are deleted. If the archive
        ' had A1 to A5 and the rows now fill 3 chunks, A4 and A5 go.
        For Each StrFile In IO.Directory.GetFiles(Percorso)
            NomeFile = IO.Path.GetFileNameWithoutExtension(StrFile)
            If Mid(NomeFile, 1, 1).ToUpper = "A" Then
                If LastFile.Length = 0 OrElse Long.Parse(Mid(NomeFile, 2)) > IndiceTabella Then
                    IO.File.Delete(StrFile)
                End If
            End If
        Next

        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Copies into Righe, an empty clone of one table of the feed, that table's rows nearest to
    ''' the feed's Product row Prodotto: the Product itself, its own Title and not its Series'
    ''' Title, the Price inside its SupplyDetail.
    ''' </summary>
    Private Sub RigheDelProdotto(Prodotto As DataRow, Righe As DataTable)
        ' Walks down one generation at a time through the relations ReadXml built from the
        ' nesting, and stops after the first generation that holds a row of Righe's table. If that
        ' table is never reached, the generations run out and Righe stays empty, so the caller's
        ' DataView sees no rows.
        Dim Livello As New List(Of DataRow) From {Prodotto}
        Do While Livello.Count > 0 AndAlso Righe.Rows.Count = 0
            Dim Sotto As New List(Of DataRow)
            For Each Riga As DataRow In Livello
                ' ImportRow works here because Righe is a Clone of that table, with the same
                ' columns.
                If Riga.Table.TableName = Righe.TableName Then Righe.ImportRow(Riga)
                For Each Relazione As DataRelation In Riga.Table.ChildRelations
                    Sotto.AddRange(Riga.GetChildRows(Relazione))
                Next
            Next
            Livello = Sotto
        Loop
    End Sub

    ''' <summary>
    ''' Loads the whole archive, collects the key text of the existing records, then turns every
    ''' .xml file of the source folder into new or replacing records and saves every chunk table.
    ''' ONIX feeds are read one Product at a time through RigheDelProdotto. Any other XML reads the
    ''' rows of its first table, filtered by txtWhere.
    ''' </summary>
    Private Sub btnImport_Click(sender As Object, e As EventArgs) Handles btnImport.Click

        If cmbArchivioPrincipale.Text.Trim.Length = 0 OrElse txtArchivioSecondario.Text.Trim.Length = 0 Then Exit Sub
        Cursor = Cursors.WaitCursor

        Dim StrArchivio As String = cmbArchivioPrincipale.SelectedValue.ToString
        Dim Percorso As String = GestioneCataloghi.GetPath(StrArchivio)
        Dim PercorsoArchivioSecondario As String = txtArchivioSecondario.Text.Trim
        Dim NomeFile As String
        Dim LastFile As String = String.Empty

        For Each StrFile In IO.Directory.GetFiles(Percorso)
            NomeFile = IO.Path.GetFileNameWithoutExtension(StrFile)
            If Mid(NomeFile, 1, 1).ToUpper = "A" Then
                If LastFile.Length = 0 OrElse Long.Parse(Mid(NomeFile, 2)) > Long.Parse(Mid(LastFile, 2)) Then
                    LastFile = NomeFile
                End If
            End If
        Next

        Dim oArchivi As New Configurazioni.Archivi
        oArchivi.ConfigurazioniSoftware = ConfigurazioniSoftware

        oArchivi.GeneraStrutturaTabella(StrArchivio)
        oArchivi.GeneraArchivioCompleto(StrArchivio)

        Dim dt As New DataTable

        ' An empty copy of chunk 0's columns, used as a one-row scratch table for non-ONIX rows.
        Dim dtToImport As DataTable = oArchivi.Gestione_List(0).Clone
        Dim oRow As DataRow

        ' If the chunk keys run without gaps, this picks the highest one. With keys 0 to 3, Count
        ' is 4 and there is no key 4, so dt is chunk 3. With keys 1 to 3, Count is 3, so dt is
        ' also chunk 3.
        If oArchivi.Gestione_List.ContainsKey(oArchivi.Gestione_List.Count) Then
            dt = oArchivi.Gestione_List(oArchivi.Gestione_List.Count)
        Else
            dt = oArchivi.Gestione_List(oArchivi.Gestione_List.Count - 1)
        End If

        ' The schema written here rebuilds empty chunk tables in the ONIX branch, and the file is
        ' deleted once everything is saved.
        dt.WriteXmlSchema(Percorso & "SchemaImport.xsd")


        'Recupera elenco chiavi da oGestioneGlobale
        Dim collChiavi As New Dictionary(Of String, Integer)
        Dim strChiave As String

        If tvwChiavi.Nodes.Count > 0 Then
            ' A record's key text is the value of each nonempty key column followed by ' #@# '.
            ' Keys C3 and C5 holding ABC and 12 give ABC' #@# 12' #@# , and a record with C3 empty
            ' gives 12' #@# . When records share a key text, only the first one's Codice is kept.
            For Each oDataRow As DataRow In oArchivi.dtGestioneGlobale.Rows
                strChiave = ""
                For Each Nodo As MyTreeViewNodeCheck In tvwChiavi.Nodes.OfType(Of MyTreeViewNodeCheck)
                    If oDataRow("C" & Nodo.Tag.ToString).ToString.Trim.Length > 0 Then
                        strChiave &= oDataRow("C" & Nodo.Tag.ToString).ToString & "' #@# "
                    End If
                Next
                If strChiave.Length > 0 AndAlso Not collChiavi.ContainsKey(strChiave) Then
                    collChiavi.Add(strChiave, Integer.Parse(oDataRow("Codice").ToString))
                End If
            Next
        End If

        ' New records are numbered after GetLastCode's result: a last code of 250 makes the first
        ' imported record 251. Indice moves on only when a record takes a new code.
        Dim CodiceMax As Integer = oArchivi.GetLastCode(oArchivi.dtGestioneGlobale)


        'Devo mettere un indice progressivo, perchè mi sled tutto casinato
        Dim Indice As Integer = CodiceMax + 1

        ' Every .xml file of the folder is read, not only the one the field tree came from, and
        ' each gets the same mapping.
        For Each StrFile In IO.Directory.GetFiles(PercorsoArchivioSecondario)
            If IO.Path.GetExtension(StrFile).ToLower = ".xml" Then
                Dim DsXml As New DataSet
                DsXml.ReadXml(StrFile)

                If DsXml.DataSetName.ToLower = "onixmessage" Then
                    ' Each Product of the feed becomes one record.
                    For Each row As DataRow In DsXml.Tables("Product").Rows
                        ' When Indice falls into a later chunk than dt, dt is saved and replaced
                        ' by an empty table built from the schema file, which takes that chunk's
                        ' place in Gestione_List. With RecordMAX = 1000, Indice 1001 belongs to
                        ' chunk 2.
                        If oArchivi.GetIndiceTabella(dt) <> Math.Ceiling(Indice / ConfigurazioniSoftware.RecordMAX) Then
                            oArchivi.SaveTable(StrArchivio, dt)
                            dt.Dispose()
                            dt = New DataTable
                            dt.ReadXmlSchema(Percorso & "SchemaImport.xsd")
                            oArchivi.Gestione_List(CInt(Math.Ceiling(Indice / ConfigurazioniSoftware.RecordMAX))) = dt
                            GC.Collect()
                            GC.WaitForPendingFinalizers()
                        End If

                        ' oRow is created from dt but added only after the key check below, so a
                        ' product that is skipped leaves dt unchanged.
                        oRow = dt.NewRow()
                        For iCampi As Integer = 0 To dt.Columns.Count - 1
                            If dt.Columns(iCampi).ColumnName.ToUpper = "CODICE" Then
                                oRow(dt.Columns(iCampi).ColumnName) = Indice
                            Else
                                ' For this column, only mapping nodes whose software side, with
                                ' the C prefix, equals the column name supply a value.
                                For Each oNode As MyTreeViewNodeCheck In tvwCampiMappatura.Nodes
                                    If "C" & oNode.Tag.ToString.Split(",")(0) = dt.Columns(iCampi).ColumnName Then
                                        For Each DataTab As DataTable In DsXml.Tables
                                            Dim StrCampoXml As String = oNode.Tag.ToString.Split(",")(1)
                                            Dim StrCampoTabella As String = String.Empty
                                            Dim Filtro As String = String.Empty

                                            ' Only the XML table named in the tag feeds this
                                            ' column, and only its rows nearest to this Product.
                                            ' A "#" part in the tag becomes the DataView filter,
                                            ' for example ProductIDType = '15' for idvalue.
                                            If StrCampoXml.Split("§")(0) = DataTab.TableName Then
                                                StrCampoTabella = StrCampoXml.Split("§")(1)
                                                If StrCampoTabella.Contains("#") Then
                                                    ' For ProductIdentifier§IDValue#ProductIDType =
                                                    ' '15', StrCampoTabella becomes IDValue and Filtro
                                                    ' becomes ProductIDType = '15'.
                                                    StrCampoTabella = StrCampoTabella.Substring(0, StrCampoTabella.IndexOf("#"))
                                                    Filtro = StrCampoXml.Split("#")(1)
                                                Else
                                                    Filtro = String.Empty
                                                End If

                                                Dim RigheProdotto As DataTable = DataTab.Clone
                                                RigheDelProdotto(row, RigheProdotto)
                                                Dim dv As New DataView(RigheProdotto, Filtro, String.Empty, DataViewRowState.CurrentRows)

                                                For Each Col As DataColumn In DataTab.Columns
                                                    If Col.ColumnName = StrCampoTabella Then
                                                        Select Case DataTab.TableName.ToLower
                                                            Case "contributor"
                                                                Select Case Col.ColumnName.ToLower
                                                                    Case "personname", "personnameinverted"
                                                                        Dim StrComp As String = String.Empty
                                                                        Dim RowView As DataRowView
                                                                        ' Names that pass the role filter are joined, and
                                                                        ' the last ", " is cut: rows Rossi and Bianchi give
                                                                        ' Rossi, Bianchi. With no rows the column gets an
                                                                        ' empty string.
                                                                        For Each RowView In dv
                                                                            StrComp += RowView(Col.ColumnName).ToString & ", "
                                                                        Next
                                                                        If StrComp.Length > 0 Then StrComp = StrComp.Substring(0, StrComp.Length - 2)

                                                                        oRow(dt.Columns(iCampi).ColumnName) = StrComp
                                                                    Case Else
                                                                        If dv.Count > 0 Then oRow(dt.Columns(iCampi).ColumnName) = dv.Item(0)(Col.ColumnName)
                                                                End Select
                                                            ' Subject headings are joined the same way. Every
                                                            ' other column takes only the first row the view
                                                            ' holds, and stays unset when the view is empty.
                                                            Case "subject"
                                                                Select Case Col.ColumnName.ToLower
                                                                    Case "subjectheadingtext"
                                                                        Dim StrComp As String = String.Empty
                                                                        Dim RowView As DataRowView
                                                                        For Each RowView In dv
                                                                            StrComp += RowView(Col.ColumnName).ToString & ", "
                                                                        Next
                                                                        If StrComp.Length > 0 Then StrComp = StrComp.Substring(0, StrComp.Length - 2)

                                                                        oRow(dt.Columns(iCampi).ColumnName) = StrComp
                                                                    Case Else
                                                                        If dv.Count > 0 Then oRow(dt.Columns(iCampi).ColumnName) = dv.Item(0)(Col.ColumnName)
                                                                End Select

                                                            Case Else
                                                                If dv.Count > 0 Then
                                                                    oRow(dt.Columns(iCampi).ColumnName) = dv.Item(0)(Col.ColumnName)
                                                                End If
                                                        End Select

                                                        Exit For
                                                    End If
                                                Next
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Next

                        ' In add mode, a product whose key text already belongs to an existing
                        ' record is dropped and uses no code. A product whose key columns are all
                        ' empty has no key text and is added.
                        If optAggiungi.Checked Then
                            Dim AddRec As Boolean = True
                            strChiave = ""
                            For Each Nodo As MyTreeViewNodeCheck In tvwChiavi.Nodes.OfType(Of MyTreeViewNodeCheck)
                                If oRow("C" & Nodo.Tag.ToString).ToString.Trim.Length > 0 Then
                                    strChiave &= oRow("C" & Nodo.Tag.ToString).ToString & "' #@# "
                                End If
                            Next
                            If strChiave.Length > 0 AndAlso collChiavi.ContainsKey(strChiave) Then
                                AddRec = False
                            End If
                            If AddRec Then
                                dt.Rows.Add(oRow)
                                Indice += 1
                            End If
                        Else
                            ' In overwrite mode, every key column, empty or not, goes to
                            ' DeleteRows with its value, and the product is then added under a new
                            ' code.
                            Dim KeyValues As New Dictionary(Of String, String)
                            For Each Nodo As MyTreeViewNodeCheck In tvwChiavi.Nodes.OfType(Of MyTreeViewNodeCheck)
                                KeyValues.Add("C" & Nodo.Tag.ToString, oRow("C" & Nodo.Tag.ToString).ToString)
                            Next
                            oArchivi.DeleteRows(StrArchivio, KeyValues)
                            dt.Rows.Add(oRow)
                            Indice += 1
                        End If

                    Next
                Else
                    ' txtWhere is used as a DataView row filter on the file's first table; an
                    ' empty text keeps every row.
                    Dim dv1 As New DataView(DsXml.Tables(0), txtWhere.Text.ToString, String.Empty, DataViewRowState.CurrentRows)

                    For Each row As DataRowView In dv1
                        ' Rows.Add(Indice) puts Indice in dtToImport's first column. The row lives
                        ' there only until it is copied into a chunk and removed at the end of
                        ' this pass.
                        oRow = dtToImport.Rows.Add(Indice)

                        'Import row da dtToImport
                        For iCampi As Integer = 0 To dtToImport.Columns.Count - 1
                            If dtToImport.Columns(iCampi).ColumnName.ToUpper = "CODICE" Then
                                oRow(dtToImport.Columns(iCampi).ColumnName) = Indice
                            Else
                                For Each oNode As MyTreeViewNodeCheck In tvwCampiMappatura.Nodes
                                    Dim ColonnaCampoSoftware As String

                                    ' A mapping from the FOTO node writes the FOTO column; any
                                    ' other software side becomes C plus its code.
                                    If oNode.Tag.ToString.StartsWith("FOTO") Then
                                        ColonnaCampoSoftware = "FOTO"
                                    Else
                                        'Se è un numero (si spera...) altrimenti il nome del campo...
                                        ColonnaCampoSoftware = "C" & oNode.Tag.ToString.Split(",")(0)
                                    End If


                                    Try
                                        If dtToImport.Columns.Contains(ColonnaCampoSoftware) Then
                                            Select Case dtToImport.Columns(ColonnaCampoSoftware).DataType.Name
                                                Case "Integer", "Int32", "Double"
                                                    ' The source column is the part of the XML side
                                                    ' after §, so Articoli§Prezzo gives Prezzo. For
                                                    ' Integer, Int32 or Double target columns, an empty
                                                    ' source value is first set to 0 in the source row
                                                    ' so that the copy carries 0.
                                                    If row(oNode.Tag.ToString.Split(",")(1).Split("§")(1)).ToString.Length = 0 Then
                                                        row(oNode.Tag.ToString.Split(",")(1).Split("§")(1)) = 0
                                                    End If
                                            End Select
                                            oRow(ColonnaCampoSoftware) = row(oNode.Tag.ToString.Split(",")(1).Split("§")(1))
                                        End If
                                    Catch
                                    End Try
                                Next
                            End If
                        Next

                        ' The row goes into the chunk that GetIndiceTabella names for dtToImport.
                        ' That chunk is created as an empty copy of dtToImport when Gestione_List
                        ' lacks it.
                        Dim iTab As Integer = oArchivi.GetIndiceTabella(dtToImport)
                        If Not oArchivi.Gestione_List.ContainsKey(iTab) Then oArchivi.Gestione_List.Add(iTab, dtToImport.Clone)

                        If optAggiungi.Checked Then
                            Dim AddRec As Boolean = True
                            ' With no existing key texts the duplicate check is skipped and every
                            ' row is added.
                            If collChiavi.Count > 0 Then
                                strChiave = ""
                                For Each Nodo As MyTreeViewNodeCheck In tvwChiavi.Nodes.OfType(Of MyTreeViewNodeCheck)
                                    If oRow("C" & Nodo.Tag.ToString).ToString.Trim.Length > 0 Then
                                        strChiave &= oRow("C" & Nodo.Tag.ToString).ToString & "' #@# "
                                    End If
                                Next
                                If strChiave.Length > 0 AndAlso collChiavi.ContainsKey(strChiave) Then
                                    AddRec = False
                                End If
                            End If
                            If AddRec Then
                                oArchivi.Gestione_List(iTab).ImportRow(oRow)
                                Indice += 1
                            End If
                        Else
                            ' Indice moves on first. When the key text matches an existing record,
                            ' the row takes that record's Codice and Indice moves back, so no new
                            ' code is used. The old record's chunk is Ceiling(code / RecordMAX):
                            ' code 2345 with RecordMAX 1000 gives chunk 3. There the old row is
                            ' found by Codice and removed before the new one goes in.
                            Indice += 1

                            'Se la voce è già presente nella tabella del database allora la devo modificare e non inserire un nuovo record....
                            'E visto che già so come aggiornarla ....

                            If collChiavi.Count > 0 Then
                                strChiave = ""
                                For Each Nodo As MyTreeViewNodeCheck In tvwChiavi.Nodes.OfType(Of MyTreeViewNodeCheck)
                                    If oRow("C" & Nodo.Tag.ToString).ToString.Trim.Length > 0 Then
                                        strChiave &= oRow("C" & Nodo.Tag.ToString).ToString & "' #@# "
                                    End If
                                Next
                                If strChiave.Length > 0 AndAlso collChiavi.ContainsKey(strChiave) Then

                                    'Il record devo sbarazzarmene subito, perchè non posso avere duplicati
                                    iTab = Math.Ceiling(collChiavi(strChiave) / ConfigurazioniSoftware.RecordMAX)
                                    Dim oDataRowCurrentData As DataRow = oArchivi.Gestione_List(iTab).Rows.Find(collChiavi(strChiave))
                                    oArchivi.Gestione_List(iTab).Rows.Remove(oDataRowCurrentData)

                                    'È un record vecchio e sovrascrivo gli stessi dati
                                    oRow("Codice") = collChiavi(strChiave)

                                    'Decremento l'indice
                                    Indice -= 1
                                End If
                            End If
                            oArchivi.Gestione_List(iTab).ImportRow(oRow)
                        End If

                        ' Removing the scratch row leaves dtToImport empty for the next source
                        ' row; the chunk keeps its own copy from ImportRow.
                        dtToImport.Rows.Remove(oRow)
                    Next
                End If

                DsXml.Dispose()
            End If
        Next

        ' Every chunk in Gestione_List is saved, including chunks the import did not touch.
        For Each dtTable As DataTable In oArchivi.Gestione_List.Values
            oArchivi.SaveTable(StrArchivio, dtTable)
        Next

        oArchivi.GenerateAllComboValues(StrArchivio)

        ' The schema file written before the loop is removed once every chunk is saved.
        FunzioniFiles.File.Delete(Percorso & "SchemaImport.xsd")

        Cursor = Cursors.Default
        Close()

    End Sub

End Class
