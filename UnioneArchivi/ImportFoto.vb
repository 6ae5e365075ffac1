''' <summary>
''' A form that copies photo files from a chosen folder into the Foto folder of a chosen catalogue
''' under PercorsoFilesDB. Load builds and binds the controls, and choosing a catalogue refills the
''' field combo through cmbArchivioPrincipale_SelectedIndexChanged. The browse button fills the
''' source path, which ends in a backslash. Import loads the whole archive and copies one file per
''' record. The file is named either by the Foto and Foto2 columns (the -1 entry) or by a field
''' value plus the typed extension, and only the second way also writes the name back into each
''' record's Foto column and saves it.
''' </summary>
Public Class ImportFoto
    Inherits Configurazioni.MyForm

    Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
    Private ReadOnly GestioneCataloghi As New Configurazioni.Cataloghi
    Private ReadOnly GestioneCatalogoStruttura As New Configurazioni.CataloghiStruttura

    Private ReadOnly lblArchivioPrincipale As New Configurazioni.MyLabel(1.0)
    Private ReadOnly lblFotoPath As New Configurazioni.MyLabel(1.0)

    Private ReadOnly cmbArchivioPrincipale As New Configurazioni.MyComboBox(1.0)
    ''' <summary>
    ''' A label rather than a text box, so the source path can only be set through
    ''' btnFotoPath_Click.
    ''' </summary>
    Private ReadOnly txtFotoPath As New Configurazioni.MyLabel(1.0)
    Private ReadOnly btnFotoPath As New Configurazioni.MyButton(1.0)

    Private ReadOnly lblCampoNome As New Configurazioni.MyLabel(1.0)
    Private ReadOnly lblFotoEstensione As New Configurazioni.MyLabel(1.0)

    Private ReadOnly cmbCampoNome As New Configurazioni.MyComboBox(1.0)
    Private ReadOnly txtFotoEstensione As New Configurazioni.MyTextBox(1.0)     'NON in lingua

    Private ReadOnly dlgFolder As New FolderBrowserDialog
    Private ReadOnly collStrutturaCampi As New Dictionary(Of String, String)    'Gestisce la struttura dei campi del db di riferimento (rif-Chiave, Descrizione-Valore)

    Private ReadOnly btnImport As New Configurazioni.MyButton(1.0)
    Private ReadOnly btnAnnulla As New Configurazioni.MyButton(1.0)

    Private Sub ImportFoto_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The selection handler is attached before the catalogue combo is bound below, so binding
        ' it and setting SelectedIndex = 0 can already fill cmbCampoNome through that handler.
        AddHandler Me.btnFotoPath.Click, AddressOf Me.btnFotoPath_Click
        AddHandler Me.cmbArchivioPrincipale.SelectedIndexChanged, AddressOf Me.cmbArchivioPrincipale_SelectedIndexChanged
        AddHandler Me.btnImport.Click, AddressOf Me.btnImport_Click
        AddHandler Me.btnAnnulla.Click, AddressOf Me.btnAnnulla_Click

        Me.Visible = False

        Me.ConfigurazioniSoftware.DefinizioneObjStd(Me)

        Me.Text = Me.ConfigurazioniSoftware.DescrizioniInLingua(794)

        ' Both catalogue helpers need the configuration before their Load calls, including
        ' GestioneCataloghi.Load a few lines below.
        Me.GestioneCataloghi.ConfigurazioniSoftware = Me.ConfigurazioniSoftware
        Me.GestioneCatalogoStruttura.ConfigurazioniSoftware = Me.ConfigurazioniSoftware

        'Archivio Principale
        With Me.lblArchivioPrincipale
            .IndiceDescrizione = 747
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            Me.Controls.Add(Me.lblArchivioPrincipale)
        End With
        With Me.cmbArchivioPrincipale
            .PosizioneRiga = Me.lblArchivioPrincipale.PosizioneRiga
            .PosizioneColonna = Me.lblArchivioPrincipale.PosizioneColonna + 1
            .DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList

            .AutoSize = False
            .Text = String.Empty
            ' Scaled by the global width factor; for example a factor of 1.5 gives 750 pixels.
            .Width = 500 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo

            Me.Controls.Add(Me.cmbArchivioPrincipale)

            Dim dtTable As List(Of Configurazioni.CatalogoClass) = GestioneCataloghi.Load()
            With cmbArchivioPrincipale
                .ValueMember = NameOf(Configurazioni.CatalogoClass.Codice)
                .DisplayMember = NameOf(Configurazioni.CatalogoClass.DescrizioneCompleta)
                .DataSource = dtTable
                .SelectedIndex = 0
            End With
        End With

        'Path Foto
        With Me.lblFotoPath
            .IndiceDescrizione = 795
            .PosizioneRiga = Me.lblArchivioPrincipale.PosizioneRiga + 1
            .PosizioneColonna = Me.lblArchivioPrincipale.PosizioneColonna
            Me.Controls.Add(Me.lblFotoPath)
        End With
        With Me.txtFotoPath
            .PosizioneRiga = Me.lblFotoPath.PosizioneRiga
            .PosizioneColonna = Me.cmbArchivioPrincipale.PosizioneColonna
            .AutoSize = False
            .Text = String.Empty
            ' Takes the catalogue combo's width, so both fields in the second column line up.
            .Width = Me.cmbArchivioPrincipale.Width
            .BackgroundStyle.Border = DevComponents.DotNetBar.eStyleBorderType.Solid
            Me.Controls.Add(Me.txtFotoPath)
        End With
        With Me.btnFotoPath
            .Height = 30 * Configurazioni.MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo
            .Width = 30 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
            .Image = Me.ConfigurazioniSoftware.imlStandard.Images.Item("APRI")
            .PosizioneRiga = Me.txtFotoPath.PosizioneRiga
            .PosizioneColonna = Me.txtFotoPath.PosizioneColonna + 1

            Me.Controls.Add(Me.btnFotoPath)
        End With

        'Campo Nome
        With Me.lblCampoNome
            .IndiceDescrizione = 814
            .PosizioneRiga = Me.lblFotoPath.PosizioneRiga + 1
            .PosizioneColonna = 1
            Me.Controls.Add(Me.lblCampoNome)
        End With
        With Me.cmbCampoNome
            .PosizioneRiga = Me.lblCampoNome.PosizioneRiga
            .PosizioneColonna = Me.lblCampoNome.PosizioneColonna + 1
            .DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList
            Me.Controls.Add(Me.cmbCampoNome)
        End With
        ' No column is set here; ConfiguraOggetti computes Left from btnImport's position.
        With Me.txtFotoEstensione
            .PosizioneRiga = Me.lblCampoNome.PosizioneRiga
            .AutoSize = False
            .Text = ".jpg"
            ' Five percent of the active monitor width; for example 1920 pixels gives 96.
            .Width = Configurazioni.MyUiScale.ActiveMonitor.Bounds.Width * 0.05

            Me.Controls.Add(Me.txtFotoEstensione)
        End With

        'Pulsanti
        With Me.btnAnnulla
            .IndiceDescrizione = 9
            ' One row below the path row, so the buttons share row 3 with cmbCampoNome and
            ' txtFotoEstensione, which ConfiguraOggetti squeezes to their left.
            .PosizioneRiga = Me.txtFotoPath.PosizioneRiga + 1
            Me.Controls.Add(Me.btnAnnulla)
        End With

        With Me.btnImport
            .IndiceDescrizione = 749
            .PosizioneRiga = Me.btnAnnulla.PosizioneRiga
            Me.Controls.Add(Me.btnImport)
        End With

        Me.ConfiguraOggetti()
    End Sub

    Private Sub ImportFoto_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' Releases the background image loaded in ConfiguraOggetti.
        If Me.BackgroundImage IsNot Nothing Then Me.BackgroundImage.Dispose()
    End Sub

    Private Sub btnAnnulla_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    Private Sub ConfiguraOggetti()
        '   Rev. 1.1.0.2 del 16/10/2020
        Me.ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        'Configuro la posizione dei pulsanti
        Me.btnAnnulla.Left = Me.btnFotoPath.Left + Me.btnFotoPath.Width - Me.btnAnnulla.Width
        Me.btnImport.Left = Me.btnAnnulla.Left - Me.btnImport.Width - 30 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo

        'Configuro il campo di inserimento dell'estensione dei file da importare (conseguentemente quello del campo del Nome)
        Me.txtFotoEstensione.Top = Me.cmbCampoNome.Top
        Me.txtFotoEstensione.Left = Me.btnImport.Left - Me.txtFotoEstensione.Width - 30 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        Me.cmbCampoNome.Width = Me.txtFotoEstensione.Left - Me.cmbCampoNome.Left - 15 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo

        Me.Width = Me.btnAnnulla.Left + Me.btnAnnulla.Width + 20 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
        Me.Height = Me.btnAnnulla.Top + Me.btnAnnulla.Height + 45 * Configurazioni.MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo

        'Configuro lo SFONDO
        If Me.ConfigurazioniSoftware.CurrentOptions.FileSfondo.Length > 0 AndAlso Me.FunzioniFiles.File.TestaEsistenza(Me.ConfigurazioniSoftware.CurrentOptions.FileSfondo) Then
            ' The file is read into memory first, so the image is built from a byte copy and not
            ' from a stream opened on the file.
            Me.BackgroundImage = Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(Me.ConfigurazioniSoftware.CurrentOptions.FileSfondo)))
        End If

        Me.CenterToActiveScreen()
    End Sub

    Private Sub btnFotoPath_Click(sender As Object, e As EventArgs)
        With Me.dlgFolder
            ' Uses the same text as the path label.
            .Description = Me.ConfigurazioniSoftware.DescrizioniInLingua(795)
            ' Opens at the path already chosen, or at the database folder the first time.
            If Me.txtFotoPath.Text.Trim.Length > 0 Then
                .SelectedPath = Me.txtFotoPath.Text.Trim
            Else
                .SelectedPath = Me.ConfigurazioniSoftware.PercorsoFilesDB
            End If

            If .ShowDialog = Windows.Forms.DialogResult.OK AndAlso .SelectedPath <> String.Empty Then
                ' The trailing backslash lets btnImport_Click append file names directly;
                ' cancelling or an empty selection leaves the path unchanged.
                Me.txtFotoPath.Text = .SelectedPath & "\"
            End If
        End With
    End Sub

    Private Sub cmbArchivioPrincipale_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' SelectedValue is the catalogue Codice, because ValueMember is bound to it in the Load
        ' handler.
        Dim dtTable As List(Of Configurazioni.CampoClass) = Me.GestioneCatalogoStruttura.Load(Me.cmbArchivioPrincipale.SelectedValue.ToString())
        ' The FOTO choice is offered only when the chosen catalogue has its Foto flag set; -1
        ' marks it because it is not a real field code.
        If Me.GestioneCataloghi.GetCatalogo(Me.cmbArchivioPrincipale.SelectedValue.ToString()).HasFoto Then
            dtTable.Add(New Configurazioni.CampoClass() With {.Codice = -1, .Descrizione = "FOTO"})
        End If

        With Me.cmbCampoNome
            ' Codice becomes SelectedValue, which btnImport_Click reads as -1 or as the field code
            ' used to build the column name.
            .ValueMember = NameOf(Configurazioni.CampoClass.Codice)
            .DisplayMember = NameOf(Configurazioni.CampoClass.Descrizione)
            .DataSource = dtTable
        End With
    End Sub

    Private Sub btnImport_Click(sender As Object, e As EventArgs)
        ' Exits silently when no catalogue or no source folder is set.
        If Me.cmbArchivioPrincipale.Text.Trim.Length = 0 OrElse Me.txtFotoPath.Text.Trim.Length = 0 Then Exit Sub

        Me.Cursor = Cursors.WaitCursor

        Dim ArchivioPrincipale As String = Me.cmbArchivioPrincipale.SelectedValue.ToString()

        Dim gestioneTabelle As Configurazioni.Archivi = New Configurazioni.Archivi() With {
            .ConfigurazioniSoftware = Me.ConfigurazioniSoftware
        }
        ' These two calls come first because the loops below read dtGestioneGlobale and
        ' Gestione_List from this instance.
        gestioneTabelle.GeneraStrutturaTabella(ArchivioPrincipale)
        gestioneTabelle.GeneraArchivioCompleto(ArchivioPrincipale)

        ' PercorsoFilesDB is concatenated directly, so it must already end with a separator; for
        ' catalogue 12 this gives PercorsoFilesDB & "12\Foto\".
        Dim FotoPathDest As String = Me.ConfigurazioniSoftware.PercorsoFilesDB & ArchivioPrincipale & "\Foto\"
        If Not Me.txtFotoPath.Text.EndsWith("\") Then Me.txtFotoPath.Text &= "\"

        ' In this branch files are only copied and no record is changed.
        If CInt(Me.cmbCampoNome.SelectedValue) = -1 Then  'Foto dal ColCurrentIntestazione FOTO
            'per ogni riga esistente verifica se esiste il file Foto e Foto2, e li copia nella cartella di destinazione
            For Each row As DataRow In gestioneTabelle.dtGestioneGlobale.Rows  'nn concerne le Liste...
                Dim NomeFoto As String = row(NameOf(Configurazioni.ArchiviClass.Foto)).ToString    'il nome file è senza estensione

                ' First pass uses the Foto value and the second pass uses Foto2, each checked and
                ' copied independently.
                For i As Integer = 1 To 2
                    If i = 2 Then   'cioè al secondo giro...
                        NomeFoto = row(NameOf(Configurazioni.ArchiviClass.Foto2)).ToString 'il nome file è senza estensione
                    End If

                    If FunzioniFiles.File.TestaEsistenza(Me.txtFotoPath.Text & NomeFoto) Then
                        ' A file already at the destination is never overwritten, so running the
                        ' import again skips files copied earlier.
                        If Not FunzioniFiles.File.TestaEsistenza(FotoPathDest & NomeFoto) Then
                            IO.File.Copy(Me.txtFotoPath.Text & NomeFoto, FotoPathDest & NomeFoto)
                        End If
                    End If
                Next

            Next
        Else
            ' Example: field code 7 reads column C7.
            Dim ColNome As String = "C" & Me.cmbCampoNome.SelectedValue.ToString 'deve essere il CodCampo
            For Each rowGestione As DataRow In gestioneTabelle.dtGestioneGlobale.Rows  'nn concerne le Liste...
                ' The extension text is appended verbatim, so it must include the dot; for example
                ' A123 with .jpg gives A123.jpg.
                Dim NomeFoto As String = rowGestione(ColNome).ToString & Me.txtFotoEstensione.Text

                If FunzioniFiles.File.TestaEsistenza(Me.txtFotoPath.Text & NomeFoto) Then
                    If Not FunzioniFiles.File.TestaEsistenza(FotoPathDest & NomeFoto) Then
                        IO.File.Copy(Me.txtFotoPath.Text & NomeFoto, FotoPathDest & NomeFoto)
                    End If

                    ' The records are split into tables of RecordMAX rows, and this picks the one
                    ' holding the record. With RecordMAX 1000, Codice 1500 gives Ceiling(1.5) = 2,
                    ' Codice 1000 gives 1 and Codice 1 gives 1.
                    Dim list_index As Integer = CInt(Math.Ceiling(CInt(rowGestione(NameOf(Configurazioni.ArchiviClass.Codice))) / Me.ConfigurazioniSoftware.RecordMAX))
                    ' Rows.Find needs a primary key on Codice in that table. Foto is set to the
                    ' name with the extension even when the copy was skipped because the
                    ' destination already existed.
                    gestioneTabelle.Gestione_List(list_index).Rows.Find(CInt(rowGestione(NameOf(Configurazioni.ArchiviClass.Codice))))(NameOf(Configurazioni.ArchiviClass.Foto)) = NomeFoto
                    ' Saves the whole table after every matched record, so a table is saved once
                    ' per photo found in it.
                    gestioneTabelle.SaveTable(ArchivioPrincipale, gestioneTabelle.Gestione_List(list_index))
                End If
            Next
        End If

        Me.Cursor = Cursors.Default
        ' Closes as soon as every row has been processed.
        Me.Close()
    End Sub

End Class
