Imports Configurazioni

''' <summary>
''' The main window, held in ConfigurazioniSoftware.frmAvvio: a menu that opens the program's
''' parts, each given ConfigurazioniSoftware; a toolbar for the item search; the chosen
''' collection's search (Articolo) beside its item form.
''' </summary>
Public Class FormPrincipale
    Inherits MyForm

    Public Property GestioneLicenza As Licenza

    Private ReadOnly mnuPrincipale As New MyMenu
    Private ReadOnly mnuCatalogo As New MyMenuItem With {.IndiceDescrizione = 17}
    Private ReadOnly mnuEsporta As New MyMenuItem With {.IndiceDescrizione = 757}
    Private ReadOnly mnuUtilita As New MyMenuItem With {.IndiceDescrizione = 42}
    Private ReadOnly mnuRegistrazione As New MyMenuItem With {.IndiceDescrizione = 66}
    Private ReadOnly mnuAbout As New MyMenuItem With {.IndiceDescrizione = 92}
    Private ReadOnly tlbStandard As New MyBubbleBar
    Private ReadOnly tlbBtnOpzioni As New MyBubbleBarButton
    Private ReadOnly tlbBtnExcel As New MyBubbleBarButton
    Private ReadOnly tlbBtnHelp As New MyBubbleBarButton

    ''' <summary>
    ''' The chosen collection, with its structure, records, search and item form.
    ''' </summary>
    Public Property CatalogoSelezionato As CatalogoClass
    Public Property CatalogoStruttura As List(Of CampoClass)
    Public Property GestioneArchivi As Archivi
    Public Property Ricerca As Ricerca.Articolo
    Public Property Scheda As SchedaArticolo

    Private Sub FormPrincipale_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ConfigurazioniSoftware.DefinizioneObjStd(Me)
        Me.Text = ConfigurazioniSoftware.Constants.Application.NomeSoftware
        Me.MaximizeBox = True
        Me.Bounds = MyUiScale.ActiveMonitor.WorkingArea

        mnuPrincipale.Items.AddRange(New ToolStripItem() {mnuCatalogo, mnuEsporta, mnuUtilita, mnuRegistrazione, mnuAbout})
        AddHandler mnuCatalogo.Click, Sub() ScegliCatalogo()
        AddHandler mnuEsporta.Click, Sub() Esporta()
        AddHandler mnuUtilita.Click, Sub()
                                         Apri(New Utilita.Utilita)
                                         ' A restore or an import may have changed the archive's files.
                                         If CatalogoSelezionato IsNot Nothing Then CaricaCatalogo(CatalogoSelezionato.Codice)
                                     End Sub
        AddHandler mnuRegistrazione.Click, Sub() Apri(New Registrazione.Registrazione With {.GestioneLicenza = GestioneLicenza})
        AddHandler mnuAbout.Click, Sub() Apri(New About.About)

        With ConfigurazioniSoftware
            tlbStandard.CreateMovingButtons(ConfigurazioniSoftware)
            tlbBtnOpzioni.ToolTipText = .DescrizioniInLingua(64)
            tlbBtnExcel.ToolTipText = .DescrizioniInLingua(.Constants.StandardDescriptions.ExportExcelForm)
            tlbBtnHelp.ToolTipText = .DescrizioniInLingua(.Constants.StandardDescriptions.Help) & " (" & .Constants.Key.Help.ToString & ")"
            tlbBtnHelp.Image = .ToolbarImageList("HELP")
        End With
        tlbStandard.MenuBarTab.Items.Add(tlbBtnOpzioni)
        tlbStandard.MenuBarTab.Items.Add(tlbBtnExcel)
        tlbStandard.MenuBarTab.Items.Add(tlbBtnHelp)
        For Each Comando As KeyValuePair(Of String, Telerik.WinControls.UI.CommandBarButton) In New Dictionary(Of String, Telerik.WinControls.UI.CommandBarButton) From {
                {"PRIMO", tlbStandard.tlbBtnPrimo}, {"PRECEDENTE", tlbStandard.tlbBtnPrecedente}, {"SUCCESSIVO", tlbStandard.tlbBtnSuccessivo},
                {"ULTIMO", tlbStandard.tlbBtnUltimo}, {"FILTRA", tlbStandard.tlbBtnTrova}, {"OPZIONI", tlbBtnOpzioni}, {"EXCEL", tlbBtnExcel}, {"HELP", tlbBtnHelp}}
            Dim Codice As String = Comando.Key
            AddHandler Comando.Value.Click, Sub() FunzioniToolbar(Codice)
        Next

        Me.Controls.Add(tlbStandard)
        Me.Controls.Add(mnuPrincipale)
        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me)
        mnuPrincipale.Dock = DockStyle.Top
        ' The clock sits at the toolbar's right end, clear of the buttons, as in the other forms.
        tlbStandard.ToolTip.Left = tlbStandard.Width - tlbStandard.ToolTip.Width
        tlbStandard.ToolTip.Anchor = AnchorStyles.Top Or AnchorStyles.Right
    End Sub

    ''' <summary>
    ''' A toolbar command, from its button or its key: the chosen collection's search runs it; before
    ''' a collection is chosen only Guida works.
    ''' </summary>
    Private Sub FunzioniToolbar(Codice As String)
        If Ricerca IsNot Nothing Then
            Ricerca.FunzioniToolbar(Codice)
        ElseIf Codice = "HELP" Then
            ConfigurazioniSoftware.Help_Avvia(Me.Text)
        End If
    End Sub

    ''' <summary>
    ''' F1 and F3 from any control of the window (Mono's grids do not hand them to KeyDown).
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If keyData = ConfigurazioniSoftware.Constants.Key.Help Then FunzioniToolbar("HELP") : Return True
        If keyData = ConfigurazioniSoftware.Constants.Key.Ricerca Then FunzioniToolbar("FILTRA") : Return True
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' After the window shows: the update check, the backup reminder, then the collection picker.
    ''' </summary>
    Private Sub FormPrincipale_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Dim Aggiornamenti As New SoftwareUpdate With {.ConfigurazioniSoftware = ConfigurazioniSoftware}
        Aggiornamenti.CheckForNewUpdates()
        ControllaBackup()
        ScegliCatalogo()
    End Sub

    ''' <summary>
    ''' Opens the Backup form when the archives were changed after their last backup.
    ''' </summary>
    Public Sub ControllaBackup()
        Dim GestioneBackup As New Configurazioni.Backup With {.ConfigurazioniSoftware = ConfigurazioniSoftware}
        If GestioneBackup.HasSegnalazione() Then
            Apri(New Utilita.Backup With {.TipoOperazione = "BACKUP", .dsCopie = GestioneBackup.dsCopie, .dtCopie = GestioneBackup.dtCopie})
        End If
    End Sub

    Private Sub Apri(Finestra As MyForm)
        Using Finestra
            Finestra.ConfigurazioniSoftware = ConfigurazioniSoftware
            Finestra.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Collezione lists the catalogues; the chosen one is loaded.
    ''' </summary>
    Public Sub ScegliCatalogo()
        Dim GestioneCataloghi As New Cataloghi With {.ConfigurazioniSoftware = ConfigurazioniSoftware}
        GestioneCataloghi.LoadTable()
        Using frm As New Ricerca.Collezione With {.ConfigurazioniSoftware = ConfigurazioniSoftware, .dtCollezioni = GestioneCataloghi.dtArchivio}
            frm.ShowDialog(Me)
            If frm.bSeleziona AndAlso frm.RowCollezione IsNot Nothing Then CaricaCatalogo(frm.RowCollezione("Catalogo").ToString)
        End Using
    End Sub

    ''' <summary>
    ''' Loads the catalogue's structure and records, and hosts its search beside its item form.
    ''' </summary>
    Public Sub CaricaCatalogo(Codice As String)
        If Ricerca IsNot Nothing Then
            Me.Controls.Remove(Ricerca)
            Me.Controls.Remove(Scheda)
            Ricerca.Dispose()
            Scheda.Dispose()
        End If
        CatalogoSelezionato = New Cataloghi With {.ConfigurazioniSoftware = ConfigurazioniSoftware}.GetCatalogo(Codice)
        CatalogoStruttura = New CataloghiStruttura With {.ConfigurazioniSoftware = ConfigurazioniSoftware}.Load(Codice)
        GestioneArchivi = New Archivi With {.ConfigurazioniSoftware = ConfigurazioniSoftware}
        GestioneArchivi.GeneraArchivioCompleto(Codice)

        Scheda = New SchedaArticolo With {.ConfigurazioniSoftware = ConfigurazioniSoftware, .GestioneArchivi = GestioneArchivi, .Catalogo = Codice, .Dock = DockStyle.Fill}
        Scheda.Definisci(CatalogoStruttura)
        Ricerca = New Ricerca.Articolo With {
            .ConfigurazioniSoftware = ConfigurazioniSoftware,
            .GestioneArchivi = GestioneArchivi,
            .NomeArchivio = Codice,
            .dvRicerca = New DataView(GestioneArchivi.dtGestioneGlobale),
            .CatalogoSelezionato = CatalogoSelezionato,
            .CatalogoStruttura = CatalogoStruttura,
            .collTitoli = Scheda.collTitoli,
            .LayoutType = Enums.GestioneArchiviLayout.CurrentRecordMulti,
            .frmChiamante = Scheda,
            .Dock = DockStyle.Left,
            .Width = CInt(Me.ClientSize.Width * 0.6)}
        Scheda.Ricerca = Ricerca
        AddHandler Ricerca.ItemOpen, AddressOf Scheda.Apri
        Me.Controls.Add(Scheda)
        Me.Controls.Add(Ricerca)
        Scheda.BringToFront()
        ' The menu and the toolbar dock first, above the search and the item form.
        tlbStandard.SendToBack()
        mnuPrincipale.SendToBack()
        Ricerca.Initialize()
    End Sub

    ''' <summary>
    ''' Parametri in EXPORT mode for the chosen collection, set as Articolo sets it for FILTRA.
    ''' </summary>
    Public Sub Esporta()
        If Ricerca Is Nothing Then Return
        Using frm As New Ricerca.Parametri With {
            .MascheraDaAprire = "EXPORT",
            .ConfigurazioniSoftware = ConfigurazioniSoftware,
            .collTitoli = Scheda.collTitoli,
            .dtArticoli = GestioneArchivi.dtGestioneGlobale,
            .CatalogoSelezionato = CatalogoSelezionato,
            .CatalogoStruttura = CatalogoStruttura,
            .Collezione = CatalogoSelezionato.Codice,
            .GestioneFoto = CatalogoSelezionato.HasFoto,
            .collTabelle = Scheda.collTabelle,
            .GestioneArchivi = GestioneArchivi,
            .frmChiamante = Scheda}
            frm.ShowDialog(Me)
        End Using
    End Sub

End Class
