' A dialog that edits the search and export options of one catalogue: which fields are hidden, how
' each field is aligned, the photo reduction percentage and the Excel page-break row count. The
' caller must set CatalogoSelezionato and CatalogoStruttura before showing it, because Form_Load
' reads both to fill dtExportCampi and the option boxes. Form_Load builds every control in code
' and binds the grid to a DataView over dtExportCampi, then ConfiguraOggetti sizes and centres the
' result. btnOK_Click reads the edited rows back: it writes alignments into the catalogue
' structure, and it puts the hidden list and the two numbers on the catalogue and saves it. It
' then sets bSeleziona to True, while Annulla closes with bSeleziona left False.
Partial Public Class ArticoloOpzioni
    Inherits Configurazioni.MyForm
#Region " Codice generato da Progettazione Windows Form "
    Public Sub New()
        MyBase.New()

        'Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        'Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent()

    End Sub
#End Region

#Region " Dichiarazioni Variabili "
    ''' <summary>
    ''' Starts as an empty instance, which the caller replaces through CatalogoSelezionato;
    ''' Form_Load and btnOK_Click both read its Codice, HasFoto and option values.
    ''' </summary>
    Private _CatalogoSelezionato As New Configurazioni.CatalogoClass
    Private _CatalogoStruttura As New List(Of Configurazioni.CampoClass)
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles

    ''' <summary>
    ''' Holds one row per structure field (Ordine, Codice, Descrizione, Visible, Allineamento); the
    ''' grid edits these rows through a DataView, and btnOK_Click reads them back from here.
    ''' </summary>
    Private ReadOnly dtExportCampi As New DataTable
    Private ReadOnly gridExportCampi As New Configurazioni.MyDataGrid
    Private ReadOnly gridExportCampi_colCodice As New Configurazioni.MyDataGridNumericColumn
    Private ReadOnly gridExportCampi_colNome As New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridExportCampi_colAllineamento As New Configurazioni.MyDataGridTextColumn
    Private ReadOnly gridExportCampi_colVisible As New Configurazioni.MyDataGridCheckBoxColumn

    Private ReadOnly panelOpzioni As New Configurazioni.MyPanel
    Private ReadOnly lblImmaginePerc As New Configurazioni.MyLabel
    Private ReadOnly lblImmaginePerc2 As New Configurazioni.MyLabel
    Private ReadOnly txtImmaginePerc As New Configurazioni.MyNumericBox

    Private ReadOnly panelOpzioni2 As New Configurazioni.MyPanel
    Private ReadOnly lblSaltoPagina As New Configurazioni.MyLabel
    Private ReadOnly lblSaltoPagina2 As New Configurazioni.MyLabel
    Private ReadOnly txtSaltoPagina As New Configurazioni.MyNumericBox

    Private ReadOnly panelBtn As New Configurazioni.MyPanel
    Private ReadOnly btnOK As New Configurazioni.MyButton
    Private ReadOnly btnAnnulla As New Configurazioni.MyButton

    Private ReadOnly tlbStandard As New Configurazioni.MyBubbleBar
    Private ReadOnly tlbBtnHelp As New Configurazioni.MyBubbleBarButton

#End Region

#Region " Proprietà "
    Public Property CatalogoSelezionato() As Configurazioni.CatalogoClass
        Get
            Return _CatalogoSelezionato
        End Get
        Set(ByVal Value As Configurazioni.CatalogoClass)
            _CatalogoSelezionato = Value
        End Set
    End Property

    Public Property CatalogoStruttura() As List(Of Configurazioni.CampoClass)
        Get
            Return _CatalogoStruttura
        End Get
        Set(ByVal Value As List(Of Configurazioni.CampoClass))
            _CatalogoStruttura = Value
        End Set
    End Property

    ''' <summary>
    ''' Set to True only in btnOK_Click just before closing, so the caller can tell a confirmed save
    ''' from a cancel or a window close.
    ''' </summary>
    Private _bSeleziona As Boolean
    Public Property bSeleziona() As Boolean
        Get
            Return _bSeleziona
        End Get
        Set(ByVal Value As Boolean)
            _bSeleziona = Value
        End Set
    End Property
#End Region

#Region " Eventi della Form "
    Private Sub Form_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The controls are ReadOnly fields, not WithEvents, so Handles clauses cannot be used and
        ' the click handlers are attached here at load time.
        AddHandler btnOK.Click, AddressOf btnOK_Click
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

        ' The form stays hidden while its controls are created and laid out, and is shown again at
        ' the end of Form_Load.
        Me.Visible = False

        With ConfigurazioniSoftware
            .DefinizioneObjStd(Me)
            Me.Text = .DescrizioniInLingua(64)
        End With

        With tlbBtnHelp
            .ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Help) & " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"
            .Image = ConfigurazioniSoftware.ToolbarImageList("HELP")
        End With
        tlbStandard.MenuBarTab.Items.Add(tlbBtnHelp)
        AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click
        Me.Controls.Add(tlbStandard)

        With dtExportCampi.Columns
            .Add("Ordine", GetType(Integer))
            .Add("Codice", GetType(Integer))
            .Add("Descrizione", GetType(String))
            .Add("Visible", GetType(Boolean))
            .Add("Allineamento", GetType(Integer))
        End With

        ' Codes of the fields stored as hidden on the catalogue; a structure field whose Codice is
        ' in this list starts with its Visible box unchecked, and all others start checked.
        Dim NotVisibleListCampi As List(Of Integer) = CatalogoSelezionato.RicercaCampiNotVisible

        ' Rows are added in CatalogoStruttura order, but the grid shows them sorted by Ordine and
        ' then Codice through the DataView below.
        For Each Campo As Configurazioni.CampoClass In CatalogoStruttura
            With dtExportCampi.Rows.Add
                .Item("Ordine") = Campo.Ordine
                .Item("Codice") = Campo.Codice
                .Item("Descrizione") = Campo.Descrizione
                .Item("Allineamento") = Campo.Allineamento
                If NotVisibleListCampi.Contains(Campo.Codice) Then
                    .Item("Visible") = False
                Else
                    .Item("Visible") = True
                End If
            End With
        Next

        ' Codice is bound but not shown, so each grid row still carries the key that btnOK_Click
        ' uses to find the matching structure row.
        With gridExportCampi_colCodice
            .DataField = "Codice"
            .Visibile = False
        End With

        With gridExportCampi_colNome
            .IndiceDescrizione = 24
            .DataField = "Descrizione"
            .Allineamento = Configurazioni.MyDataGridTextColumn.valAllineamento.Sinistra
            .Locked = True
            .Width = CInt(Configurazioni.MyUiScale.ActiveMonitor.Bounds.Width * 0.3)
        End With

        ' The check column stores "True" or "False" as text and displays the ON or OFF image from
        ' imlCheck in place of the value.
        Dim val_True As New C1.Win.C1TrueDBGrid.ValueItem
        Dim val_False As New C1.Win.C1TrueDBGrid.ValueItem
        val_True.Value = True.ToString
        val_True.DisplayValue = ConfigurazioniSoftware.imlCheck.Images("ON")
        val_False.Value = False.ToString
        val_False.DisplayValue = ConfigurazioniSoftware.imlCheck.Images("OFF")
        With gridExportCampi_colVisible
            .DataField = "Visible"
            .IndiceDescrizione = 803
            .ValueItems.Values.Add(val_True)
            .ValueItems.Values.Add(val_False)
        End With

        ' Alignment codes 0 to 3 each get a localized caption; once Translate is set below, the
        ' combo box shows the caption while the row keeps the integer code.
        Dim val_0 As New C1.Win.C1TrueDBGrid.ValueItem
        Dim val_1 As New C1.Win.C1TrueDBGrid.ValueItem
        Dim val_2 As New C1.Win.C1TrueDBGrid.ValueItem
        Dim val_3 As New C1.Win.C1TrueDBGrid.ValueItem
        val_0.Value = "0"
        val_0.DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(828)
        val_1.Value = "1"
        val_1.DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(829)
        val_2.Value = "2"
        val_2.DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(830)
        val_3.Value = "3"
        val_3.DisplayValue = ConfigurazioniSoftware.DescrizioniInLingua(831)
        With gridExportCampi_colAllineamento
            .DataField = "Allineamento"
            .IndiceDescrizione = 827
            .ValueItems.Values.Add(val_0)
            .ValueItems.Values.Add(val_1)
            .ValueItems.Values.Add(val_2)
            .ValueItems.Values.Add(val_3)
            .Width = CInt(Configurazioni.MyUiScale.ActiveMonitor.Bounds.Width * 0.08)
        End With

        With gridExportCampi
            .PosizioneRiga = 1
            .AllowAddNew = False
            .AllowDelete = False
            .VScrollBar.Style = C1.Win.C1TrueDBGrid.ScrollBarStyleEnum.Automatic
            .HScrollBar.Style = C1.Win.C1TrueDBGrid.ScrollBarStyleEnum.Automatic
            .MaxRow = dtExportCampi.Rows.Count + 1
            .Columns.Add(gridExportCampi_colCodice)
            .Columns.Add(gridExportCampi_colNome)
            .Columns.Add(gridExportCampi_colVisible)
            .Columns.Add(gridExportCampi_colAllineamento)
            .Width = CInt(Configurazioni.MyUiScale.ActiveMonitor.Bounds.Width * 0.12)
        End With
        Me.Controls.Add(gridExportCampi)
        With gridExportCampi_colAllineamento
            .ValueItems.Presentation = C1.Win.C1TrueDBGrid.PresentationEnum.ComboBox
            .ValueItems.Translate = True
        End With
        ' No row filter and a sort of "Ordine,Codice"; edits made through this view change the
        ' rows of dtExportCampi, which is what btnOK_Click iterates.
        Dim DataView As New DataView(dtExportCampi, String.Empty, "Ordine,Codice", DataViewRowState.CurrentRows)
        gridExportCampi.SetDataBinding(DataView, String.Empty, True)

        ' Running row index for the vertical layout. With photos, the grid sits on row 1,
        ' panelOpzioni on 2, panelOpzioni2 on 3 and panelBtn on 4; without photos, panelOpzioni2
        ' takes row 2 and panelBtn row 3.
        Dim PosizioneRiga As Integer = gridExportCampi.PosizioneRiga + 1

        ' The photo percentage panel is built only for catalogues with photos; ConfiguraOggetti
        ' checks HasFoto again before measuring or moving it.
        If CatalogoSelezionato.HasFoto Then
            With panelOpzioni
                .PosizioneRiga = PosizioneRiga
                Me.Controls.Add(panelOpzioni)
            End With
            With lblImmaginePerc
                .PosizioneRiga = 1
                .PosizioneColonna = 1
                .IndiceDescrizione = 758 ' % da ridurre ...
                .AutoSize = False
                .Width = CInt(Configurazioni.MyUiScale.ActiveMonitor.Bounds.Width * 0.12)
                panelOpzioni.Controls.Add(lblImmaginePerc)
            End With
            With txtImmaginePerc
                .PosizioneRiga = lblImmaginePerc.PosizioneRiga
                .PosizioneColonna = lblImmaginePerc.PosizioneColonna + 1
                ' Sets the limits of the percentage box to 500 and 10; btnOK_Click later compares
                ' the entered value with Minimum before using it.
                .Definisci_Limiti(500, 10)
                .Text = CatalogoSelezionato.RicercaFotoPerc.ToString
                panelOpzioni.Controls.Add(txtImmaginePerc)
            End With
            With lblImmaginePerc2
                .AutoSize = False
                .PosizioneRiga = lblImmaginePerc.PosizioneRiga
                .PosizioneColonna = txtImmaginePerc.PosizioneColonna + 1
                .IndiceDescrizione = 759
                .Width = CInt(Configurazioni.MyUiScale.ActiveMonitor.Bounds.Width * 0.15)
                panelOpzioni.Controls.Add(lblImmaginePerc2)
            End With
            ' Moves the next panel to the row after the photo panel.
            PosizioneRiga = panelOpzioni.PosizioneRiga + 1
        End If

        With panelOpzioni2
            .PosizioneRiga = PosizioneRiga
            Me.Controls.Add(panelOpzioni2)
        End With

        With lblSaltoPagina
            .AutoSize = False
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            .IndiceDescrizione = 785
            .Width = CInt(Configurazioni.MyUiScale.ActiveMonitor.Bounds.Width * 0.2)
            panelOpzioni2.Controls.Add(lblSaltoPagina)
        End With
        With txtSaltoPagina
            .PosizioneRiga = lblSaltoPagina.PosizioneRiga
            .PosizioneColonna = lblSaltoPagina.PosizioneColonna + 1
            ' A value of 0 is allowed here; btnOK_Click also treats an empty box as 0.
            .Definisci_Limiti(100000, 0) ' 100.000 righe di excel ...
            .Text = CatalogoSelezionato.ExcelSaltoPagina.ToString
            panelOpzioni2.Controls.Add(txtSaltoPagina)
        End With
        With lblSaltoPagina2
            .PosizioneRiga = lblSaltoPagina.PosizioneRiga
            .PosizioneColonna = txtSaltoPagina.PosizioneColonna + 1
            .IndiceDescrizione = 786
            panelOpzioni2.Controls.Add(lblSaltoPagina2)
        End With

        With panelBtn
            ' The button panel always sits one row below panelOpzioni2, whether or not the photo
            ' panel exists.
            .PosizioneRiga = panelOpzioni2.PosizioneRiga + 1
            Me.Controls.Add(panelBtn)
        End With
        With btnOK
            .IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.OK
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            panelBtn.Controls.Add(btnOK)
        End With
        With btnAnnulla
            .IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
            .PosizioneRiga = btnOK.PosizioneRiga
            .PosizioneColonna = btnOK.PosizioneColonna + 1
            panelBtn.Controls.Add(btnAnnulla)
        End With

        ' This must run after every control has been added, because it measures their final
        ' positions and sizes to set the form size.
        ConfiguraOggetti()

        Me.Visible = True
    End Sub
    Private Sub Form_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' The help key goes to the same routine as the toolbar help button.
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
            FunzioniToolbar("HELP")
        End If
    End Sub
#End Region

#Region " Funzioni e Subroutine "
    ''' <summary>
    ''' The width is the largest right edge among the grid and the option panels, plus a scaled
    ''' margin of 20. The height reaches the bottom of the button panel plus a scaled margin of 45
    ''' and is capped at the monitor working area, with scrolling turned on when capped. Each block
    ''' is then centred on the final width.
    ''' </summary>
    Private Sub ConfiguraOggetti()

        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me)

        ' Math.Max with 0 keeps the starting width from going negative.
        Dim WidthMax As Integer = Math.Max(0, gridExportCampi.Left + gridExportCampi.Width)
        If CatalogoSelezionato.HasFoto Then
            ' The panels are placed at a scaled left of 20 before measuring, so their right edge
            ' already includes that margin.
            panelOpzioni.Left = CInt(20 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            WidthMax = Math.Max(WidthMax, panelOpzioni.Left + panelOpzioni.Width)
        End If
        panelOpzioni2.Left = CInt(20 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
        WidthMax = Math.Max(WidthMax, panelOpzioni2.Left + panelOpzioni2.Width)

        Me.Width = CInt(WidthMax + 20 * Configurazioni.MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)

        Me.Height = CInt(panelBtn.Top + panelBtn.Height + (45 * Configurazioni.MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo))
        ' Taller than the working area: the form is cut to fit and AutoScroll lets the user reach
        ' the buttons.
        If Me.Height > Configurazioni.MyUiScale.ActiveMonitor.WorkingArea.Height Then
            Me.Height = Configurazioni.MyUiScale.ActiveMonitor.WorkingArea.Height
            Me.AutoScroll = True
        Else
            Me.AutoScroll = False
        End If

        ' Centring uses the final form width. For example, a form 501 wide and a grid 300 wide
        ' give (501 - 300) / 2 = 100.5, which CInt rounds to 100 (it rounds half to even).
        gridExportCampi.Left = CInt((Me.Width - gridExportCampi.Width) / 2)
        If CatalogoSelezionato.HasFoto Then
            panelOpzioni.Left = CInt((Me.Width - panelOpzioni.Width) / 2)
        End If
        panelOpzioni2.Left = CInt((Me.Width - panelOpzioni2.Width) / 2)
        panelBtn.Left = CInt((Me.Width - panelBtn.Width) / 2)

        ' The background image is loaded only when a path is configured and the file exists.
        If ConfigurazioniSoftware.CurrentOptions.FileSfondo.Length > 0 Then
            If FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.CurrentOptions.FileSfondo) Then
                Me.BackgroundImage = Image.FromFile(ConfigurazioniSoftware.CurrentOptions.FileSfondo)
            End If
        End If

        ' Keeps the toolbar tooltip against the right edge of the form and as tall as the toolbar.
        tlbStandard.ToolTip.Left = Me.Width - tlbStandard.ToolTip.Width
        tlbStandard.ToolTip.Height = tlbStandard.Height

        CenterToActiveScreen()

    End Sub
    Private Sub btnAnnulla_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub
#End Region

#Region " Toolbar - Menu "
    Private Sub tlbBtnHelp_Click(sender As Object, e As EventArgs)
        FunzioniToolbar("HELP")
    End Sub
    ''' <summary>
    ''' Toolbar commands arrive here by code string, from both the help button and the help key.
    ''' </summary>
    Private Sub FunzioniToolbar(ByVal CodiceFunzione As String)
        Select Case CodiceFunzione
            Case "HELP"
                If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                End If

        End Select
    End Sub
#End Region

#Region "Salvataggio e Chiusura"
    ''' <summary>
    ''' Confirms the edits. It saves the alignments into the catalogue structure, then the hidden
    ''' list, the photo percentage and the page break through the catalogue itself, and closes with
    ''' bSeleziona set to True.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim Cataloghi_Struttura As New Configurazioni.CataloghiStruttura With {.ConfigurazioniSoftware = Me.ConfigurazioniSoftware}
        ' Loads the stored structure of the selected catalogue into dtArchivio, so that only the
        ' Allineamento values are changed before SaveCampi.
        Cataloghi_Struttura.LoadTable(CatalogoSelezionato.Codice, False)
        'Salvataggio esportazione campi (Excel)
        Dim NotVisibleList As New List(Of Integer)
        For Each rGrid As DataRow In dtExportCampi.Rows
            ' Each unchecked row adds its Codice to the hidden list, which replaces the
            ' catalogue's list as a whole.
            If Not DirectCast(rGrid.Item("Visible"), Boolean) Then
                NotVisibleList.Add(DirectCast(rGrid.Item("Codice"), Integer))
            End If
            ' Every grid Codice must exist in the loaded structure, because element 0 of the
            ' Select result is taken directly.
            Cataloghi_Struttura.dtArchivio.Select(String.Format("Codice = {0}", DirectCast(rGrid.Item("Codice"), Integer)))(0)("Allineamento") = DirectCast(rGrid.Item("Allineamento"), Integer)
        Next
        ' Alignments are saved with the structure here. The hidden-field list, the photo
        ' percentage and the page break are only set on CatalogoSelezionato, and Cataloghi.Save
        ' persists them further down.
        Cataloghi_Struttura.SaveCampi(CatalogoSelezionato.Codice)
        CatalogoSelezionato.RicercaCampiNotVisible = NotVisibleList
        ' Foto
        If txtImmaginePerc.Visible AndAlso txtImmaginePerc.Text.Length > 0 AndAlso Integer.Parse(txtImmaginePerc.Text) >= txtImmaginePerc.Minimum Then
            ' Only a changed percentage acts. The Foto_Ricerca folder under PercorsoFilesDB and
            ' the catalogue code is deleted with all its contents, a failed delete is ignored, and
            ' the folder is recreated if it is then missing.
            If Not CatalogoSelezionato.RicercaFotoPerc = Integer.Parse(txtImmaginePerc.Text) Then
                CatalogoSelezionato.RicercaFotoPerc = Integer.Parse(txtImmaginePerc.Text)
                Dim FotoRicercaDirInfo As New System.IO.DirectoryInfo(String.Format("{0}{1}\Foto_Ricerca\", ConfigurazioniSoftware.PercorsoFilesDB, CatalogoSelezionato.Codice))
                Try
                    FotoRicercaDirInfo.Delete(True)
                Catch ex As Exception
                End Try
                If Not FotoRicercaDirInfo.Exists Then
                    FunzioniFiles.Directory.Create(FotoRicercaDirInfo.FullName)
                End If
            End If
        End If
        ' An empty page-break box is taken as 0, no break.
        CatalogoSelezionato.ExcelSaltoPagina = If(txtSaltoPagina.Text.Length = 0, 0, Integer.Parse(txtSaltoPagina.Text))
        ' Cataloghi.Save writes the catalogue with the options set above: the hidden list, the
        ' photo percentage and the page break.
        Dim Cataloghi As New Configurazioni.Cataloghi With {.ConfigurazioniSoftware = Me.ConfigurazioniSoftware}
        Cataloghi.Save(CatalogoSelezionato)

        ' Marks a confirmed save for the caller before the form closes.
        bSeleziona = True
        Me.Close()
    End Sub
#End Region
End Class
