' Builds a filter dialog from the controls of a caller form, then applies the chosen filters
' either to pick records (RICERCA mode) or to export them (EXPORT mode), with WEB handled in
' layout and help. Form_Load walks frmChiamante.Controls. For each check box, combo, text box,
' date box and grid combo column it accepts, it adds one row of filter controls, and it also adds
' a row to the in-memory field table dtWebCampi. ConfiguraOggetti then turns those rows into final
' positions. btnOK_Click reads the checked rows into three public filter dictionaries and passes
' them with dtArticoli to ConfigurazioniSoftware.GetFilters. It then either closes with bSeleziona
' set or hands the filtered view to a clsExport object, whose events move the progress bar and
' close the form. MascheraDaAprire, frmChiamante, collTitoli and CatalogoSelezionato must be set
' before the form loads.
Imports Configurazioni
Imports FunzioniComuni

''' <summary>
''' Controls are placed by giving them a PosizioneRiga and PosizioneColonna. The pixel adjustments
''' in ConfiguraOggetti read Left and Width only after ConfigurazioneStandardOggetti has run, so
''' code that needs real sizes belongs there and not in Form_Load.
''' </summary>
Public Class Parametri
    Inherits MyForm

    ''' <summary>
    ''' Hooks the exporter's two events once per instance, before Load, so progress and completion
    ''' reach this form when btnOK_Click starts an export. EsportaCollezione already exists here
    ''' because field initializers run before the constructor body.
    ''' </summary>
    Public Sub New()
        ' Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata InitializeComponent().

        ' GESTIONE REPORTING 
        AddHandler EsportaCollezione.ElaborazioneTerminata, New Ricerca.clsExport.ElaborazioneTerminataEventHandler(AddressOf frmElaborazioneTerminata)
        AddHandler EsportaCollezione.ContinuaElaborazione, New Ricerca.clsExport.ContinuaElaborazioneEventHandler(AddressOf frmElaborazioneContinua)

    End Sub

    Public Delegate Sub Thread_NewRow()
    Public Delegate Sub Thread_WEB_NewRow()
    Public Delegate Sub Thread_WEB_end()
    Public Delegate Sub Thread_end()

#Region " Declare Variabili "

    ''' <summary>
    ''' Used only to test whether the saved web settings file and the background image file exist
    ''' before they are read.
    ''' </summary>
    Private ReadOnly FunzioniFiles As New GestioneFiles

    Public Property GestioneArchivi As Archivi
    ''' <summary>
    ''' Filled by btnOK_Click and passed to GetFilters, with a key prefix for each kind. A check box
    ''' uses "@#@" plus the field, with value "Y" or "N". An exact combo match uses the bare field,
    ''' with the chosen text as value. A date range uses "#@#" plus a finished expression, with an
    ''' empty value. Dictionary.Add throws on a repeated key.
    ''' </summary>
    Public Property collFiltri_Esatti As New Dictionary(Of String, String)
    ''' <summary>
    ''' Keyed by the integer parsed from a grid column's Tag. The value joins every chosen condition
    ''' for columns sharing that Tag with AND, for example Colore = 'Rosso' AND Taglia = 'M'.
    ''' </summary>
    Public Property collFiltri_GridCombo As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Maps a field to its text for partial matches, with single quotes already doubled. The
    ''' exact-match values in collFiltri_Esatti keep the raw trimmed text.
    ''' </summary>
    Public Property collFiltri_Parziali As New Dictionary(Of String, String)

    Private _ArticoloEvidenziato As Integer
    Private _MascheraDaAprire As String
    Private _Collezione As String
    Private _GestioneFoto As Boolean

    Private _collTitoli As Dictionary(Of String, String)
    ''' <summary>
    ''' Maps a DataField to its caption. Form_Load reads it with Item for check box and combo
    ''' fields, so a missing key there raises KeyNotFoundException. The text box and grid branches
    ''' test ContainsKey first.
    ''' </summary>
    Public Property collTitoli As Dictionary(Of String, String)
        Get
            Return _collTitoli
        End Get
        Set(value As Dictionary(Of String, String))
            _collTitoli = value
        End Set
    End Property

    ''' <summary>
    ''' Passed through unchanged to the exporter along with collSort_Tabelle; nothing in this form
    ''' reads them.
    ''' </summary>
    Public collTabelle As Specialized.StringCollection
    Public collSort_Tabelle As Specialized.StringCollection
    Private _dtArticoli As DataTable
    ''' <summary>
    ''' The unfiltered article table. btnOK_Click hands it to GetFilters, which returns the DataView
    ''' that is then checked for emptiness or exported.
    ''' </summary>
    Public Property dtArticoli As DataTable
        Get
            Return _dtArticoli
        End Get
        Set(value As DataTable)
            _dtArticoli = value
        End Set
    End Property

    Private _CatalogoSelezionato As CatalogoClass
    ''' <summary>
    ''' GetFilters receives its Codice in every mode, so it must be set before OK is pressed. Export
    ''' mode also shows its ExcelSaltoPagina value, writes the edited value back and saves the
    ''' catalog through Cataloghi.
    ''' </summary>
    Public Property CatalogoSelezionato As CatalogoClass
        Get
            Return _CatalogoSelezionato
        End Get
        Set(value As CatalogoClass)
            _CatalogoSelezionato = value
        End Set
    End Property

    Private _CatalogoStruttura As List(Of CampoClass)
    Public Property CatalogoStruttura As List(Of CampoClass)
        Get
            Return _CatalogoStruttura
        End Get
        Set(value As List(Of CampoClass))
            _CatalogoStruttura = value
        End Set
    End Property

    Private _frmChiamante As System.Windows.Forms.Control
    ''' <summary>
    ''' The form whose direct child controls Form_Load scans to decide which filter rows to build;
    ''' it must be set before the form is shown.
    ''' </summary>
    Public Property frmChiamante As System.Windows.Forms.Control
        Get
            Return _frmChiamante
        End Get
        Set(value As System.Windows.Forms.Control)
            _frmChiamante = value
        End Set
    End Property

    ''' <summary>
    ''' One entry per filter row, in row order. Its Tag (CHECK, COMBO, TESTO, DATA or GRID-COMBO)
    ''' selects how btnOK_Click reads the row's linked controls.
    ''' </summary>
    Private ReadOnly chkFiltro_Collection As New List(Of MyCheck_Filtro)
    ''' <summary>
    ''' These four lists hold the value controls of the filter rows. ConfiguraOggetti scans them for
    ''' the rightmost edge, which sets the starting form width.
    ''' </summary>
    Private ReadOnly chkCampi_Collection As New List(Of MyCheckBox)
    Private ReadOnly cmbCampiFilter_Collection As New List(Of MyComboBoxPartialSearch)
    Private ReadOnly cmbCampi_Collection As New List(Of MyComboBox)
    Private ReadOnly txtCampi_Collection As New List(Of MyTextBox)
    ''' <summary>
    ''' Row counter shared by every branch of the Form_Load scan. It is incremented before use, so
    ''' the first filter row is row 1.
    ''' </summary>
    Private IndiceRiga As Integer

    ''' <summary>
    ''' The last control placed in the main column of rows, together with its row. Each later panel
    ''' goes at LastRow + 1. A Nothing value after the scan means no filter row and no export panel
    ''' was built.
    ''' </summary>
    Dim LastObj As Control
    Dim LastRow As Integer
    Private _bSeleziona As Boolean
    ''' <summary>
    ''' Set True only when a RICERCA search finds at least one row, just before the form closes. In
    ''' every other outcome it keeps its previous value.
    ''' </summary>
    Public Property bSeleziona As Boolean
        Get
            Return _bSeleziona
        End Get
        Set(value As Boolean)
            _bSeleziona = value
        End Set
    End Property
    Public RowArticolo As DataRow
    Public RowIndex As Integer

    Public Property SearchSort As String = String.Empty
    ''' <summary>
    ''' Target format handed to clsExport.ExportTo; it stays "EXCEL" unless the caller changes it
    ''' before OK.
    ''' </summary>
    Public ExportTo As String = "EXCEL"
    ''' <summary>
    ''' Runs the export. Its events are wired with AddHandler in the constructor rather than by
    ''' Handles clauses.
    ''' </summary>
    Private WithEvents EsportaCollezione As New clsExport

#End Region

#Region " Ordinamento "

    Private ReadOnly panelOrdine As New MyPanel
    Private ReadOnly lblCampi As New MyLabel(1)
    Private ReadOnly lblOrdine As New MyLabel(1)
    ''' <summary>
    ''' Holds the sortable fields not yet chosen. tvwOrdine holds the chosen ones, and their order
    ''' from top to bottom becomes the sort order of the export.
    ''' </summary>
    Private ReadOnly tvwCampi As New MyTreeViewCheck
    Private ReadOnly tvwOrdine As New MyTreeViewCheck
    Private ReadOnly btnOrdineAggiungi As New MyButton(1)
    Private ReadOnly btnOrdineRimuovi As New MyButton(1)

#End Region

#Region " Opzioni Foto "

    Private ReadOnly panelOpzioni As New MyPanel
    Private ReadOnly lblImmaginePerc As New MyLabel(1)
    Private ReadOnly lblImmaginePerc2 As New MyLabel(1)
    ''' <summary>
    ''' Image size percentage. It is shown only when GestioneFoto is set and is saved back to
    ''' CurrentOptions.ImmagineDimensionePerc on OK.
    ''' </summary>
    Private ReadOnly txtImmaginePerc As New MyNumericBox
    Private ReadOnly lblImmagineDestra As New MyLabel(1)
    Private ReadOnly chkImmagineDestra As New MyCheckBox

#End Region

#Region " Altre Opzioni "

    Private ReadOnly panelOpzioni2 As New MyPanel
    Private ReadOnly lblSaltoPagina As New MyLabel(1)
    Private ReadOnly lblSaltoPagina2 As New MyLabel(1)
    ''' <summary>
    ''' Edits CatalogoSelezionato.ExcelSaltoPagina; an emptied box is saved as 0.
    ''' </summary>
    Private ReadOnly txtSaltoPagina As New MyNumericBox
    Private ReadOnly lblStampaBlank As New MyLabel(1)
    Private ReadOnly chkStampaBlank As New MyCheckBox

#End Region

#Region " Ordinamento Web "

    Public RegistrationMail As String
    Public UserName As String
    Public Password As String

    ''' <summary>
    ''' Sorted view over dtWebCampi, ordered by Ordine then Codice. It is bound to gridWebCampi and
    ''' read by btnOK_Click to list the fields marked Pubblica.
    ''' </summary>
    Private dvWebCampi As DataView

    Private ReadOnly dsWebCampi As New DataSet
    ''' <summary>
    ''' One row per field found on the caller form, with the columns Ordine, Codice, Descrizione and
    ''' Pubblica. Pubblica starts True, is overridden from the collection's saved XML in
    ''' DefinizioneGridWeb, and is written back to that file after an export.
    ''' </summary>
    Private ReadOnly dtWebCampi As New DataTable
    Private ReadOnly gridWebCampi As New MyDataGrid
    Private ReadOnly gridWebCampi_colCodice As New MyDataGridNumericColumn
    Private ReadOnly gridWebCampi_colNome As New MyDataGridTextColumn
    Private ReadOnly gridWebCampi_colPubblica As New MyDataGridCheckBoxColumn

    Private ReadOnly lblCategoria As New MyLabel(1)
    Private ReadOnly txtCategoria As New MyLabel(1)
    Private ReadOnly cmbCategoria As New MyComboBox(1)
    ''' <summary>
    ''' Set by cmbCategoria_KeyDown and read by the KeyPress event that follows for the same key.
    ''' </summary>
    Dim AccettaChar As Boolean

#End Region

    ''' <summary>
    ''' Counts exported rows. btnOK_Click resets and sizes it, frmElaborazioneContinua advances it,
    ''' and frmElaborazioneTerminata fills it.
    ''' </summary>
    Private ReadOnly ProgressExport As New MyProgressBar

#Region " Tool Bar "

    Private ReadOnly PanelBtn As New MyPanel
    Private ReadOnly btnOK As New MyButton(1)
    Private ReadOnly btnAnnulla As New MyButton(1)

    Private ReadOnly tlbStandard As New MyBubbleBar
    Private ReadOnly tlbBtnHelp As New MyBubbleBarButton

#End Region

    ''' <summary>
    ''' Builds the whole dialog while hidden and then shows it. When nothing was built, it instead
    ''' runs the OK action at once and closes. The button handlers are attached here rather than in
    ''' the constructor.
    ''' </summary>
    Private Sub Form_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' EVENTI WEB 
        AddHandler Me.cmbCategoria.KeyDown, AddressOf cmbCategoria_KeyDown
        AddHandler Me.cmbCategoria.KeyPress, New System.Windows.Forms.KeyPressEventHandler(AddressOf Me.cmbCategoria_KeyPress)

        ' EVENTI PER L'ORDINAMENTO 
        AddHandler Me.btnOrdineAggiungi.Click, AddressOf btnOrdineAggiungi_Click
        AddHandler Me.btnOrdineRimuovi.Click, AddressOf btnOrdineRimuovi_Click

        ' EVENTI PER ESPORTAZIONE 
        AddHandler btnOK.Click, AddressOf btnOK_Click
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

        ' INIZIALIZZAZIONE OGGETTI 
        Me.Visible = False

        ' Volta counts sort-tree nodes and is incremented before each store, so nodoVolta uses
        ' indices 1 to 35 and index 0 stays empty. At most 35 sortable fields fit in the array.
        Dim Volta As Integer
        Dim nodoVolta(35) As MyTreeViewNodeCheck

        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")

        Me.Text = ConfigurazioniSoftware.DescrizioniInLingua(64)

        With Me.tlbBtnHelp
            .ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Help) & " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"
            .Image = ConfigurazioniSoftware.ToolbarImageList("HELP")
        End With
        Me.tlbStandard.MenuBarTab.Items.Add(Me.tlbBtnHelp)

        AddHandler tlbBtnHelp.Click, New EventHandler(AddressOf tlbBtnHelp_Click)
        Me.Controls.Add(Me.tlbStandard)

        ' The column names must match the saved XML that DefinizioneGridWeb reads by Codice and
        ' Pubblica, because the same table is written with its schema after an export.
        With dtWebCampi.Columns
            .Add("Ordine", GetType(Integer))
            .Add("Codice", GetType(String))
            .Add("Descrizione", GetType(String))
            .Add("Pubblica", GetType(Boolean))
        End With
        dsWebCampi.Tables.Add(dtWebCampi)

        ' Only direct children of the caller form are scanned, in collection order. Controls
        ' nested inside the caller's panels or group boxes produce no row.
        For Each currControl As Control In frmChiamante.Controls()
            If TypeOf (currControl) Is MyCheckBox Then
                Dim chk As MyCheckBox = currControl
                IndiceRiga += 1

                ' A check box row has three parts: the filter switch in column 1, the caption in
                ' column 2, and a disabled copy of the check box in column 3. The copy's state
                ' becomes the Y or N value in btnOK_Click.
                Dim chkFiltro As New MyCheck_Filtro
                chkFiltro.PosizioneRiga = IndiceRiga
                chkFiltro.PosizioneColonna = 1
                chkFiltro.DataField = chk.DataField
                chkFiltro.Tag = "CHECK"
                Me.Controls.Add(chkFiltro)
                chkFiltro_Collection.Add(chkFiltro)

                Dim lblFiltro As New MyLabel(1)
                lblFiltro.PosizioneRiga = IndiceRiga
                lblFiltro.PosizioneColonna = 2
                lblFiltro.Text = ConfigurazioniSoftware.DescrizioniInLingua(65) & " " & collTitoli.Item(chkFiltro.DataField)
                Me.Controls.Add(lblFiltro)

                Dim chkCampo As New MyCheckBox
                chkCampo.PosizioneRiga = IndiceRiga
                chkCampo.PosizioneColonna = 3
                chkCampo.DataField = chk.DataField
                chkCampo.Enabled = False
                Me.Controls.Add(chkCampo)

                chkFiltro.ObjCollegato = chkCampo
                chkCampi_Collection.Add(chkCampo)

                LastObj = chkCampo
                LastRow = chkCampo.PosizioneRiga

                Dim newDR As DataRow = dtWebCampi.Rows.Add()
                ' The caller check box's Tag supplies the Ordine that sorts the web grid. Combo
                ' and date rows leave Ordine empty.
                newDR("Ordine") = chk.Tag
                newDR("Codice") = chk.DataField
                newDR("Descrizione") = collTitoli.Item(chk.DataField)
                newDR("Pubblica") = True

            ElseIf TypeOf (currControl) Is MyComboBox OrElse TypeOf (currControl) Is MyComboBoxPartialSearch Then
                ' Both combo types are reduced to the same five values, so a single block below
                ' can build the row.
                Dim strDataField As String = String.Empty
                Dim intWidth As Integer
                Dim strValueMember As String
                Dim strDisplayMember As String
                Dim objDataSource As Object = Nothing
                If TypeOf (currControl) Is MyComboBox Then
                    Dim cmb As MyComboBox = currControl
                    strDataField = cmb.DataField
                    intWidth = cmb.Width
                    strValueMember = cmb.DisplayMember
                    strDisplayMember = cmb.DisplayMember
                    objDataSource = cmb.DataSource
                ElseIf TypeOf (currControl) Is MyComboBoxPartialSearch Then
                    Dim cmb As MyComboBoxPartialSearch = currControl
                    strDataField = cmb.DataField
                    intWidth = cmb.Width
                    strValueMember = cmb.ValueMember
                    strDisplayMember = cmb.DisplayMember
                    objDataSource = cmb.DataSource
                End If

                ' A combo without a DataField gets no filter row, no sort node and no web-grid
                ' row.
                If strDataField.Length > 0 Then
                    IndiceRiga += 1

                    Dim chkFiltro As New MyCheck_Filtro
                    chkFiltro.PosizioneRiga = IndiceRiga
                    chkFiltro.PosizioneColonna = 1
                    chkFiltro.DataField = strDataField
                    chkFiltro.Tag = "COMBO"
                    Me.Controls.Add(chkFiltro)
                    chkFiltro_Collection.Add(chkFiltro)

                    Dim lblFiltro As New MyLabel(1)
                    lblFiltro.PosizioneRiga = IndiceRiga
                    lblFiltro.PosizioneColonna = 2
                    lblFiltro.Text = ConfigurazioniSoftware.DescrizioniInLingua(65) & " " & collTitoli.Item(chkFiltro.DataField)
                    Me.Controls.Add(lblFiltro)

                    ' Search-type choices for this row. ID 0 means an exact match on the value
                    ' combo and ID 1 a partial match on the hidden text box, which is how
                    ' btnOK_Click reads SelectedValue.
                    Dim lstRicerca As New List(Of GenericListClass)
                    Dim lstItemRicerca As GenericListClass

                    lstItemRicerca = New GenericListClass
                    lstItemRicerca.ID = 0
                    lstItemRicerca.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(777)
                    lstRicerca.Add(lstItemRicerca)

                    lstItemRicerca = New GenericListClass
                    lstItemRicerca.ID = 1
                    lstItemRicerca.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(778)
                    lstRicerca.Add(lstItemRicerca)

                    Dim cmbTipoRicerca As New MyCombo_TipoRicerca
                    cmbTipoRicerca.PosizioneRiga = IndiceRiga
                    cmbTipoRicerca.PosizioneColonna = 3
                    cmbTipoRicerca.DisplayMember = "Descrizione"
                    cmbTipoRicerca.ValueMember = "ID"
                    cmbTipoRicerca.DataSource = lstRicerca
                    cmbTipoRicerca.DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList
                    With cmbTipoRicerca
                        ' Doubles whatever default width the control was created with.
                        .Width = .Width * 2
                        .Enabled = False
                    End With
                    Me.Controls.Add(cmbTipoRicerca)
                    chkFiltro.ObjTipoRicerca = cmbTipoRicerca

                    Dim cmbColl As New MyComboBoxPartialSearch(1)
                    With cmbColl
                        .PosizioneRiga = IndiceRiga
                        .PosizioneColonna = 4
                        ' With no data source the value combo stays empty. Otherwise it shares the
                        ' caller combo's source, is sorted by the value member, shows that member
                        ' in an extra untitled column, and gets a Contains filter descriptor on
                        ' the display member.
                        If Not objDataSource Is Nothing Then
                            .ValueMember = strValueMember
                            .DisplayMember = strDisplayMember
                            .DataSource = objDataSource

                            Dim sort As New Telerik.WinControls.Data.SortDescriptor With {
                                .PropertyName = strValueMember
                            }
                            .EditorControl.SortDescriptors.Add(sort)

                            Dim column As New Telerik.WinControls.UI.GridViewTextBoxColumn(strValueMember)
                            column.HeaderText = String.Empty
                            .Columns.Add(column)

                            Dim filterDesc As New Telerik.WinControls.Data.FilterDescriptor
                            filterDesc.PropertyName = .DisplayMember
                            filterDesc.Operator = Telerik.WinControls.Data.FilterOperator.Contains
                            .EditorControl.MasterTemplate.FilterDescriptors.Add(filterDesc)
                        End If
                        .Width = intWidth
                        .DataField = strDataField
                        .Enabled = False
                    End With
                    Me.Controls.Add(cmbColl)
                    cmbCampiFilter_Collection.Add(cmbColl)
                    chkFiltro.ObjCollegato = cmbColl

                    ' Partial-match text box stacked in the same cell and width as the value
                    ' combo. It starts hidden, and cmbTipoRicerca receives both controls, so the
                    ' chosen type decides which of them btnOK_Click reads.
                    Dim txtColl As New MyTextBox(1)
                    With txtColl
                        .PosizioneRiga = cmbColl.PosizioneRiga
                        .PosizioneColonna = cmbColl.PosizioneColonna
                        .Width = cmbColl.Width
                        .DataField = cmbColl.DataField
                        .Enabled = False
                        .Visible = False
                    End With
                    Me.Controls.Add(txtColl)
                    cmbTipoRicerca.ObjCombo = cmbColl
                    cmbTipoRicerca.ObjTextBox = txtColl
                    txtCampi_Collection.Add(txtColl)

                    LastObj = cmbColl
                    LastRow = cmbColl.PosizioneRiga

                    ' Only in export mode does each combo field also become a node of the sort
                    ' tree.
                    If MascheraDaAprire = "EXPORT" Then
                        Volta += 1
                        nodoVolta(Volta) = New MyTreeViewNodeCheck
                        nodoVolta(Volta).Text = collTitoli.Item(strDataField)
                        nodoVolta(Volta).Tag = strDataField
                        tvwCampi.Nodes.Add(nodoVolta(Volta))
                    End If

                    ' IMPOSTAZIONE DATA RIGA GRIDDA
                    Dim newDR As DataRow = dtWebCampi.Rows.Add()
                    ' Combo rows set Codice, caption and the default Pubblica flag but no Ordine.
                    newDR("Codice") = strDataField
                    newDR("Descrizione") = collTitoli.Item(strDataField)
                    newDR("Pubblica") = True
                End If

            ElseIf TypeOf (currControl) Is MyTextBox Then
                Dim txt As MyTextBox = currControl
                ' Text boxes without a DataField are ignored entirely, as are those bound to
                ' CODICE, FOTO or FOTO2 (compared in upper case).
                If txt.DataField IsNot Nothing AndAlso txt.DataField.ToUpper <> "CODICE" AndAlso txt.DataField.ToUpper <> "FOTO" AndAlso txt.DataField.ToUpper <> "FOTO2" Then
                    ' Numeric boxes and fields without a caption get no filter row. They still
                    ' reach the web grid below, and the sort tree when they have a caption.
                    If Not TypeOf (txt) Is MyNumericBox AndAlso collTitoli.ContainsKey(txt.DataField) Then
                        IndiceRiga += 1
                        Dim chkFiltro As New MyCheck_Filtro
                        chkFiltro.PosizioneRiga = IndiceRiga
                        chkFiltro.PosizioneColonna = 1
                        chkFiltro.DataField = txt.DataField
                        chkFiltro.Tag = "TESTO"
                        Me.Controls.Add(chkFiltro)
                        chkFiltro_Collection.Add(chkFiltro)

                        Dim lblFiltro As New MyLabel(1)
                        lblFiltro.PosizioneRiga = IndiceRiga
                        lblFiltro.PosizioneColonna = 2
                        lblFiltro.Text = ConfigurazioniSoftware.DescrizioniInLingua(65) & " " & collTitoli.Item(chkFiltro.DataField)
                        Me.Controls.Add(lblFiltro)

                        Dim lstRicerca As New List(Of GenericListClass)
                        Dim lstItemRicerca As GenericListClass

                        ' Only ID 1 is offered, so a text field can be filtered only by a partial
                        ' match on its text box.
                        lstItemRicerca = New GenericListClass
                        lstItemRicerca.ID = 1
                        lstItemRicerca.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(778)
                        lstRicerca.Add(lstItemRicerca)

                        Dim cmbTipoRicerca As New MyCombo_TipoRicerca
                        cmbTipoRicerca.PosizioneRiga = IndiceRiga
                        cmbTipoRicerca.PosizioneColonna = 3
                        cmbTipoRicerca.DisplayMember = "Descrizione"
                        cmbTipoRicerca.ValueMember = "ID"
                        cmbTipoRicerca.DataSource = lstRicerca
                        cmbTipoRicerca.DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList
                        With cmbTipoRicerca
                            .Width = .Width * 2
                            .Enabled = False
                        End With
                        Me.Controls.Add(cmbTipoRicerca)
                        chkFiltro.ObjTipoRicerca = cmbTipoRicerca


                        ' Unlike the combo rows, this text box is visible from the start, because
                        ' it is the row's only value control.
                        Dim txtColl As New MyTextBox(1)
                        With txtColl
                            .PosizioneRiga = IndiceRiga
                            .PosizioneColonna = 4
                            .Width = txt.Width
                            .DataField = txt.DataField
                            .Enabled = False
                            .Visible = True
                        End With
                        Me.Controls.Add(txtColl)
                        cmbTipoRicerca.ObjTextBox = txtColl
                        txtCampi_Collection.Add(txtColl)

                        LastObj = txtColl
                        LastRow = txtColl.PosizioneRiga
                    End If

                    If MascheraDaAprire = "EXPORT" Then
                        If collTitoli.ContainsKey(txt.DataField) Then
                            Volta += 1
                            nodoVolta(Volta) = New MyTreeViewNodeCheck
                            nodoVolta(Volta).Text = collTitoli.Item(txt.DataField)
                            nodoVolta(Volta).Tag = txt.DataField
                            tvwCampi.Nodes.Add(nodoVolta(Volta))
                        End If
                    End If

                    ' Every accepted text box adds a web-grid row. Ordine is copied only when the
                    ' caller box has a Tag, and Descrizione only when a caption exists.
                    Dim newDR As DataRow = dtWebCampi.Rows.Add()
                    If txt.Tag IsNot Nothing Then newDR("Ordine") = txt.Tag
                    newDR("Codice") = txt.DataField
                    If collTitoli.ContainsKey(txt.DataField) Then newDR("Descrizione") = collTitoli.Item(txt.DataField)
                    newDR("Pubblica") = True
                End If

            ElseIf TypeOf (currControl) Is MyDateBox Then
                Dim txt As MyDateBox = currControl
                ' In a date row the linked object is a borderless panel. On the panel's own row 1
                ' it holds a from box, a no-data link, a to box and a second link.
                If txt.DataField IsNot Nothing AndAlso collTitoli.ContainsKey(txt.DataField) Then
                    IndiceRiga += 1
                    Dim chkFiltro As New MyCheck_Filtro
                    Dim pnlFiltro As New MyPanel
                    chkFiltro.PosizioneRiga = IndiceRiga
                    chkFiltro.PosizioneColonna = 1
                    chkFiltro.DataField = txt.DataField
                    chkFiltro.Tag = "DATA"
                    chkFiltro.ObjCollegato = pnlFiltro
                    Me.Controls.Add(chkFiltro)
                    chkFiltro_Collection.Add(chkFiltro)

                    Dim lblFiltro As New MyLabel(1)
                    lblFiltro.PosizioneRiga = IndiceRiga
                    lblFiltro.PosizioneColonna = 2
                    lblFiltro.Text = ConfigurazioniSoftware.DescrizioniInLingua(65) & " " & collTitoli.Item(chkFiltro.DataField)
                    Me.Controls.Add(lblFiltro)

                    ' The panel gets a row but no column; ConfiguraOggetti later moves it to the
                    ' left edge of the search-type combos.
                    pnlFiltro.PosizioneRiga = IndiceRiga
                    pnlFiltro.Tag = "NOBORDER-SPACEMIN"
                    pnlFiltro.Enabled = False
                    Me.Controls.Add(pnlFiltro)

                    Dim lblCampoDa1 As New MyLabel(1)
                    lblCampoDa1.PosizioneRiga = 1
                    lblCampoDa1.PosizioneColonna = 1
                    lblCampoDa1.Text = ConfigurazioniSoftware.DescrizioniInLingua(812)
                    pnlFiltro.Controls.Add(lblCampoDa1)

                    Dim txtColl As New MyDateBox
                    txtColl.PosizioneRiga = 1
                    txtColl.PosizioneColonna = lblCampoDa1.PosizioneColonna + 1
                    txtColl.Width = txt.Width
                    txtColl.DataField = txt.DataField
                    txtColl.Visible = True
                    ' The tags DATA-DA and DATA-A tell btnOK_Click which box is the lower bound
                    ' (>=) and which is the upper bound (<=).
                    txtColl.Tag = "DATA-DA"
                    ' Both boxes start with CustomFormat set to NoDataValue, so they display that
                    ' text. btnOK_Click skips any box whose Text still equals NoDataValue, which
                    ' is how an unset bound is left out.
                    txtColl.Text = String.Empty
                    txtColl.Format = DateTimePickerFormat.Custom
                    txtColl.CustomFormat = txtColl.NoDataValue
                    pnlFiltro.Controls.Add(txtColl)

                    Dim lnkNoData As New MyLink_NoData
                    lnkNoData.PosizioneRiga = 1
                    lnkNoData.PosizioneColonna = txtColl.PosizioneColonna + 1
                    lnkNoData.txtControlData = txtColl
                    pnlFiltro.Controls.Add(lnkNoData)

                    Dim lblCampoA1 As New MyLabel(1)
                    lblCampoA1.PosizioneRiga = 1
                    lblCampoA1.PosizioneColonna = lnkNoData.PosizioneColonna + 1
                    lblCampoA1.Text = ConfigurazioniSoftware.DescrizioniInLingua(813)
                    pnlFiltro.Controls.Add(lblCampoA1)

                    Dim txtColl1 As New MyDateBox
                    txtColl1.PosizioneRiga = 1
                    txtColl1.PosizioneColonna = lblCampoA1.PosizioneColonna + 1
                    txtColl1.Width = txt.Width
                    txtColl1.DataField = txt.DataField
                    txtColl1.Visible = True
                    txtColl1.Tag = "DATA-A"
                    txtColl1.Text = String.Empty
                    txtColl1.Format = DateTimePickerFormat.Custom
                    txtColl1.CustomFormat = txtColl1.NoDataValue
                    pnlFiltro.Controls.Add(txtColl1)

                    Dim lnkNoData1 As New MyLink_NoData
                    lnkNoData1.PosizioneRiga = 1
                    lnkNoData1.PosizioneColonna = txtColl1.PosizioneColonna + 1
                    lnkNoData1.txtControlData = txtColl1
                    pnlFiltro.Controls.Add(lnkNoData1)

                    LastObj = pnlFiltro
                    LastRow = pnlFiltro.PosizioneRiga
                End If

                If MascheraDaAprire = "EXPORT" Then
                    Volta += 1
                    nodoVolta(Volta) = New MyTreeViewNodeCheck
                    nodoVolta(Volta).Text = collTitoli.Item(txt.DataField)
                    nodoVolta(Volta).Tag = txt.DataField
                    tvwCampi.Nodes.Add(nodoVolta(Volta))
                End If

                Dim newDR As DataRow = dtWebCampi.Rows.Add()
                newDR("Codice") = txt.DataField
                newDR("Descrizione") = collTitoli.Item(txt.DataField)
                newDR("Pubblica") = True

                ' GRIDDA 
            ElseIf TypeOf (currControl) Is MyDataGrid Then

                Dim myGrid As MyDataGrid = currControl

                ' Each grid column presented as a combo becomes its own filter row and other
                ' columns are skipped. The grid still adds one web-grid row after the loop.
                For Each myColumn As C1.Win.C1TrueDBGrid.C1DataColumn In myGrid.Columns
                    If myColumn.ValueItems.Presentation = C1.Win.C1TrueDBGrid.PresentationEnum.ComboBox Then

                        IndiceRiga += 1

                        Dim chkFiltro As New MyCheck_Filtro
                        chkFiltro.PosizioneRiga = IndiceRiga
                        chkFiltro.PosizioneColonna = 1
                        ' DataField becomes the column Tag, then "@", then the column DataField.
                        ' btnOK_Click splits this on "@" and parses the first part as an Integer,
                        ' so the column Tag must hold a whole number.
                        chkFiltro.DataField = myColumn.Tag.ToString & "@" & myColumn.DataField
                        chkFiltro.Tag = "GRID-COMBO"
                        Me.Controls.Add(chkFiltro)
                        chkFiltro_Collection.Add(chkFiltro)

                        Dim lblFiltro As New MyLabel(1)
                        lblFiltro.PosizioneRiga = IndiceRiga
                        lblFiltro.PosizioneColonna = 2
                        lblFiltro.Text = ConfigurazioniSoftware.DescrizioniInLingua(65) & " " & myColumn.Caption
                        Me.Controls.Add(lblFiltro)

                        ' Only ID 0 is offered, so a grid column can be matched only exactly
                        ' against one of its listed values.
                        Dim lstRicerca As New List(Of GenericListClass)
                        Dim lstItemRicerca As GenericListClass

                        lstItemRicerca = New GenericListClass
                        lstItemRicerca.ID = 0
                        lstItemRicerca.Descrizione = ConfigurazioniSoftware.DescrizioniInLingua(777)
                        lstRicerca.Add(lstItemRicerca)

                        Dim cmbTipoRicerca As New MyCombo_TipoRicerca
                        cmbTipoRicerca.PosizioneRiga = IndiceRiga
                        cmbTipoRicerca.PosizioneColonna = 3
                        cmbTipoRicerca.DisplayMember = "Descrizione"
                        cmbTipoRicerca.ValueMember = "ID"
                        cmbTipoRicerca.DataSource = lstRicerca
                        cmbTipoRicerca.DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList
                        With cmbTipoRicerca
                            .Width = .Width * 2
                            .Enabled = False
                        End With
                        Me.Controls.Add(cmbTipoRicerca)
                        chkFiltro.ObjTipoRicerca = cmbTipoRicerca

                        Dim cmbCampi As New MyComboBox(1)
                        With cmbCampi
                            .PosizioneRiga = IndiceRiga
                            .PosizioneColonna = 4
                            ' The value combo lists the column's DisplayValue texts in the grid's
                            ' own order, since SortStyle is None. btnOK_Click compares the chosen
                            ' display text, not the stored value.
                            For Each item As C1.Win.C1TrueDBGrid.ValueItem In myColumn.ValueItems.Values
                                .Items.Add(item.DisplayValue.ToString)
                            Next
                            .DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList
                            .SortStyle = Telerik.WinControls.Enumerations.SortStyle.None
                            ' A fixed base width of 300 scaled by the global screen width factor;
                            ' a factor of 1.5 gives 450.
                            .Width = 300 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
                            .DataField = myColumn.Tag.ToString & "@" & myColumn.DataField
                            .Enabled = False
                        End With
                        Me.Controls.Add(cmbCampi)
                        chkFiltro.ObjCollegato = cmbCampi
                        cmbCampi_Collection.Add(cmbCampi)
                        cmbTipoRicerca.ObjComboFree = cmbCampi

                        LastObj = cmbCampi
                        LastRow = cmbCampi.PosizioneRiga

                    End If
                Next

                Dim newDR As DataRow = dtWebCampi.Rows.Add()
                ' The grid's web-table row gets Ordine 36 and uses the grid's Tag as Codice.
                ' Descrizione is filled only when that Tag has a caption.
                newDR("Ordine") = 36
                newDR("Codice") = myGrid.Tag
                If myGrid.Tag IsNot Nothing AndAlso collTitoli.ContainsKey(myGrid.Tag.ToString) Then
                    newDR("Descrizione") = collTitoli.Item(myGrid.Tag.ToString)
                End If
                newDR("Pubblica") = True

            End If
        Next

        ' The export-only panels follow the filter rows, each at LastRow + 1: the sort trees, the
        ' optional image options, the other options and the web grid.
        If MascheraDaAprire = "EXPORT" Then
            With panelOrdine
                If LastObj IsNot Nothing Then
                    ' With no filter rows, the sort panel starts at row 1.
                    .PosizioneRiga = LastRow + 1
                Else
                    .PosizioneRiga = 1
                End If
            End With
            Me.Controls.Add(panelOrdine)
            LastObj = panelOrdine
            LastRow = panelOrdine.PosizioneRiga

            With lblCampi
                .PosizioneRiga = 1
                .PosizioneColonna = 1
                .Text = ConfigurazioniSoftware.DescrizioniInLingua(79)
            End With
            panelOrdine.Controls.Add(lblCampi)

            With lblOrdine
                .PosizioneRiga = lblCampi.PosizioneRiga
                .Text = ConfigurazioniSoftware.DescrizioniInLingua(80)
            End With
            panelOrdine.Controls.Add(lblOrdine)

            With tvwCampi
                .PosizioneRiga = lblCampi.PosizioneRiga + 1
                .PosizioneColonna = lblCampi.PosizioneColonna
                .ImageList = ConfigurazioniSoftware.imlCheck
                .MaxVisibleNodes = 3
            End With
            panelOrdine.Controls.Add(tvwCampi)

            tvwOrdine.ImageList = ConfigurazioniSoftware.imlCheck
            panelOrdine.Controls.Add(tvwOrdine)

            btnOrdineAggiungi.Image = ConfigurazioniSoftware.imlStandard.Images("AGGIUNGI")
            panelOrdine.Controls.Add(btnOrdineAggiungi)

            btnOrdineRimuovi.Image = ConfigurazioniSoftware.imlStandard.Images("RIMUOVI")
            panelOrdine.Controls.Add(btnOrdineRimuovi)

            ' The image panel is added only when GestioneFoto is set; otherwise panelOpzioni2
            ' follows the sort panel directly.
            If GestioneFoto Then
                With panelOpzioni
                    .PosizioneRiga = LastRow + 1
                End With
                Me.Controls.Add(panelOpzioni)
                LastObj = panelOpzioni
                LastRow = panelOpzioni.PosizioneRiga

                With lblImmaginePerc
                    .PosizioneRiga = 1
                    .PosizioneColonna = 1
                    .IndiceDescrizione = 758
                End With
                panelOpzioni.Controls.Add(lblImmaginePerc)

                With txtImmaginePerc
                    .PosizioneRiga = lblImmaginePerc.PosizioneRiga
                    .PosizioneColonna = lblImmaginePerc.PosizioneColonna + 1
                    .Definisci_Limiti(500, 10, 0)
                    .Text = ConfigurazioniSoftware.CurrentOptions.ImmagineDimensionePerc.ToString
                End With
                panelOpzioni.Controls.Add(txtImmaginePerc)

                With lblImmaginePerc2
                    .AutoSize = False
                    .PosizioneRiga = lblImmaginePerc.PosizioneRiga
                    .PosizioneColonna = txtImmaginePerc.PosizioneColonna + 1
                    .IndiceDescrizione = 759
                    ' Fixed label width of a quarter of the active monitor's width, so a
                    ' 1920-pixel monitor gives 480.
                    .Width = Configurazioni.MyUiScale.ActiveMonitor.Bounds.Width * 0.25
                End With
                panelOpzioni.Controls.Add(lblImmaginePerc2)

                With lblImmagineDestra
                    .IndiceDescrizione = 791
                    .PosizioneRiga = lblImmaginePerc.PosizioneRiga
                    .PosizioneColonna = lblImmaginePerc2.PosizioneColonna + 1
                End With
                panelOpzioni.Controls.Add(lblImmagineDestra)

                With chkImmagineDestra
                    .PosizioneRiga = lblImmagineDestra.PosizioneRiga
                    .PosizioneColonna = lblImmagineDestra.PosizioneColonna + 1
                    .Checked = ConfigurazioniSoftware.CurrentOptions.HasImmagineDestra
                End With
                panelOpzioni.Controls.Add(chkImmagineDestra)
            End If


            With Me.panelOpzioni2
                .PosizioneRiga = LastRow + 1
            End With
            Me.Controls.Add(Me.panelOpzioni2)
            LastObj = Me.panelOpzioni2
            LastRow = Me.panelOpzioni2.PosizioneRiga

            With Me.lblSaltoPagina
                .AutoSize = False
                .PosizioneRiga = 1
                .PosizioneColonna = 1
                .IndiceDescrizione = 785
                ' A fifth of the monitor width, which is 384 pixels on a 1920-pixel monitor.
                .Width = Configurazioni.MyUiScale.ActiveMonitor.Bounds.Width * 0.2
            End With
            Me.panelOpzioni2.Controls.Add(Me.lblSaltoPagina)

            With Me.txtSaltoPagina
                .PosizioneRiga = Me.lblSaltoPagina.PosizioneRiga
                .PosizioneColonna = Me.lblSaltoPagina.PosizioneColonna + 1
                .Definisci_Limiti(100000, 0, 0)
                ' Shows the catalog's stored value; btnOK_Click parses the edited box and writes
                ' it back to the catalog.
                .Text = CatalogoSelezionato.ExcelSaltoPagina.ToString
            End With
            Me.panelOpzioni2.Controls.Add(Me.txtSaltoPagina)

            With Me.lblSaltoPagina2
                .PosizioneRiga = Me.lblSaltoPagina.PosizioneRiga
                .PosizioneColonna = Me.txtSaltoPagina.PosizioneColonna + 1
                .IndiceDescrizione = 786
            End With
            Me.panelOpzioni2.Controls.Add(Me.lblSaltoPagina2)

            With Me.lblStampaBlank
                .IndiceDescrizione = 792
                .PosizioneRiga = Me.lblSaltoPagina.PosizioneRiga
                .PosizioneColonna = Me.lblSaltoPagina2.PosizioneColonna + 1
            End With
            Me.panelOpzioni2.Controls.Add(Me.lblStampaBlank)

            With Me.chkStampaBlank
                .PosizioneRiga = Me.lblStampaBlank.PosizioneRiga
                .PosizioneColonna = Me.lblStampaBlank.PosizioneColonna + 1
                .Checked = ConfigurazioniSoftware.CurrentOptions.HasBlankFields
            End With
            Me.panelOpzioni2.Controls.Add(Me.chkStampaBlank)

            ' Must run after the scan has filled dtWebCampi, because it merges the saved flags
            ' into those rows and sizes the grid from their count.
            DefinizioneGridWeb()

            ' The grid goes one row below panelOpzioni2, the last panel added.
            Me.gridWebCampi.PosizioneRiga = LastRow + 1
        End If

        ' The progress bar and the button panel are added in every mode; ConfiguraOggetti sets
        ' their final positions.
        Me.Controls.Add(Me.ProgressExport)
        Me.Controls.Add(Me.PanelBtn)

        With Me.btnOK
            .IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.OK
            .PosizioneRiga = 1
            .PosizioneColonna = 1
        End With
        Me.PanelBtn.Controls.Add(Me.btnOK)

        With Me.btnAnnulla
            .IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla
            ' In RICERCA the two buttons sit side by side below the rows. In the other modes they
            ' are stacked, so the panel fits beside the sort panel or the grid.
            If MascheraDaAprire = "RICERCA" Then
                .PosizioneRiga = Me.btnOK.PosizioneRiga
                .PosizioneColonna = Me.btnOK.PosizioneColonna + 1
            Else
                .PosizioneRiga = Me.btnOK.PosizioneRiga + 1
                .PosizioneColonna = Me.btnOK.PosizioneColonna
            End If
        End With
        Me.PanelBtn.Controls.Add(Me.btnAnnulla)

        ' Export mode always sets LastObj through panelOrdine. The direct-OK path below therefore
        ' happens only in the other modes, when the caller form offered no filterable control.
        If LastObj IsNot Nothing Then
            ConfiguraOggetti()
            Me.Visible = True

            ' 2014 - MARZO 
            ' Allineamento Checkbox a Combo e Campi 
            For Each chk As CheckBox In chkFiltro_Collection
                ' Setting True and then False changes the value twice. Each filter box's
                ' CheckedChanged handling thus runs in both states before the form is seen, and
                ' each row ends unchecked.
                chk.Checked = True
                chk.Checked = False
            Next
        Else
            ' With nothing to show, the OK logic runs with empty filter dictionaries, so
            ' GetFilters gets only the catalog code and the full table, and the form closes
            ' without being shown.
            btnOK_Click(btnOK, Nothing)
            Me.Close()
        End If

    End Sub


    ''' <summary>
    ''' The help key opens the same topic as the toolbar button.
    ''' </summary>
    Private Sub Form_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
            FunzioniToolbar("HELP")
        End If
    End Sub

    ''' <summary>
    ''' Turns the cell layout into final pixel positions. MaxLeft tracks the rightmost edge of any
    ''' content and ends as the usable form width. The mode then decides where the button panel, the
    ''' progress bar and the form edges go.
    ''' </summary>
    Private Sub ConfiguraOggetti()
        Dim MaxLeft As Integer
        Dim lngOK As Integer

        ' Must run first, because every Left, Width and Top read below assumes the standard layout
        ' has already placed the controls.
        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        ' CALCOLA LO SPOSTAMENTO PER L'ALLINEAMENTO DEI CONTROLLI 
        For Each currTextBox As Configurazioni.MyTextBox In txtCampi_Collection
            ' For example, a text box at Left 200 with Width 150 raises MaxLeft to 350 if no
            ' earlier control reached further.
            If currTextBox.Left + currTextBox.Width > MaxLeft Then
                MaxLeft = currTextBox.Left + currTextBox.Width
            End If
        Next
        For Each currCombobox As Configurazioni.MyComboBoxPartialSearch In cmbCampiFilter_Collection
            If currCombobox.Left + currCombobox.Width > MaxLeft Then
                MaxLeft = currCombobox.Left + currCombobox.Width
            End If
        Next
        For Each currCombobox As Configurazioni.MyComboBox In cmbCampi_Collection
            If currCombobox.Left + currCombobox.Width > MaxLeft Then
                MaxLeft = currCombobox.Left + currCombobox.Width
            End If
        Next
        For Each currCheck As Configurazioni.MyCheckBox In chkCampi_Collection
            If currCheck.Left + currCheck.Width > MaxLeft Then
                MaxLeft = currCheck.Left + currCheck.Width
            End If
        Next


        ' ALLINEA I CONTROLLI 
        Dim LughezzaFiltro As Integer

        ' The search-type combos all sit in column 3, so the first one found gives the x position.
        ' If no row has one, LughezzaFiltro stays 0.
        For Each chk As MyCheck_Filtro In chkFiltro_Collection
            If chk.ObjTipoRicerca IsNot Nothing Then
                LughezzaFiltro = chk.ObjTipoRicerca.Left
                Exit For
            End If
        Next

        ' Date panels have no column and no type combo. They are moved to start where the type
        ' combos start, so they span both columns, and their group box frame is hidden.
        For Each chk As MyCheck_Filtro In chkFiltro_Collection
            If chk.ObjCollegato IsNot Nothing AndAlso TypeOf (chk.ObjCollegato) Is MyPanel Then
                Dim currPanel As MyPanel = chk.ObjCollegato
                currPanel.GroupBoxElement.Visibility = Telerik.WinControls.ElementVisibility.Hidden
                currPanel.Left = LughezzaFiltro
                If currPanel.Left + currPanel.Width > MaxLeft Then
                    MaxLeft = currPanel.Left + currPanel.Width
                End If
            End If
        Next

        ' ORDINAMENTO 
        ' In base al metodo di visualizzazione caricamento 
        If MascheraDaAprire = "EXPORT" Then

            ' CONTROLLO FOTO 
            If GestioneFoto Then
                ' Placing the panel at 20 scaled pixels lets its right edge count toward MaxLeft;
                ' it is centred later, once MaxLeft is final.
                With panelOpzioni
                    .Left = 20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
                    If .Left + .Width > MaxLeft Then
                        MaxLeft = .Left + .Width
                    End If
                End With
            Else
                Me.panelOpzioni.Visible = False
            End If

            panelOpzioni2.Left = 20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
            If panelOpzioni2.Left + panelOpzioni2.Width > MaxLeft Then
                MaxLeft = panelOpzioni2.Left + panelOpzioni2.Width
            End If

            ' Adds a 20-pixel gap, scaled by the height factor, above the sort panel and above the
            ' web grid.
            panelOrdine.Top += CInt(20 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
            gridWebCampi.Top += CInt(20 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)

            ' The source tree is capped at a quarter of the monitor width but is never narrower
            ' than either caption, so the caption over the destination tree also fits.
            If tvwCampi.Width > CInt(Configurazioni.MyUiScale.ActiveMonitor.Bounds.Width * 0.25) Then
                tvwCampi.Width = CInt(Configurazioni.MyUiScale.ActiveMonitor.Bounds.Width * 0.25)
            End If
            If lblCampi.Width > tvwCampi.Width Then
                tvwCampi.Width = lblCampi.Width
            End If
            If lblOrdine.Width > tvwCampi.Width Then
                tvwCampi.Width = lblOrdine.Width
            End If

            ' The add and remove buttons are square (width set to height), placed just right of
            ' the source tree and stacked 5 scaled pixels apart.
            With btnOrdineAggiungi
                .Top = tvwCampi.Top
                .Left = tvwCampi.Left + tvwCampi.Width + CInt(5 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
                .Width = .Height
            End With

            With btnOrdineRimuovi
                .Top = btnOrdineAggiungi.Top + btnOrdineAggiungi.Height + CInt(5 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
                .Left = btnOrdineAggiungi.Left
                .Width = btnOrdineAggiungi.Width
            End With

            ' Grows the sort panel so the remove button keeps a 5-pixel margin below it; the panel
            ' is never shrunk here.
            If panelOrdine.Height < btnOrdineRimuovi.Top + btnOrdineRimuovi.Height + CInt(5 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo) Then
                panelOrdine.Height = btnOrdineRimuovi.Top + btnOrdineRimuovi.Height + CInt(5 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
            End If

            ' The destination caption and tree sit to the right of the buttons and copy the source
            ' tree's size.
            lblOrdine.Left = btnOrdineAggiungi.Left + btnOrdineAggiungi.Width + (5 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            With tvwOrdine
                .Top = tvwCampi.Top
                .Left = lblOrdine.Left
                .Width = tvwCampi.Width
                .Height = tvwCampi.Height
            End With

            ' The panel width repeats the source tree's left margin on the right side.
            panelOrdine.Width = tvwOrdine.Left + tvwOrdine.Width + tvwCampi.Left
            If panelOrdine.Width + (20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo) > MaxLeft Then
                MaxLeft = panelOrdine.Width + (20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            End If

            ' Centres the panel inside MaxLeft. The division yields a Double that VB rounds to
            ' even when stored, so MaxLeft 801 and width 500 give 150.5, stored as 150.
            panelOrdine.Left = (MaxLeft - panelOrdine.Width) / 2

            ' lngOK is the running top for the panels stacked under the sort panel, each placed 10
            ' scaled pixels below the previous one.
            lngOK = panelOrdine.Top + panelOrdine.Height + CInt(10 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)

            If GestioneFoto Then
                panelOpzioni.Top = lngOK
                panelOpzioni.Left = (MaxLeft - panelOpzioni.Width) / 2
                lngOK = panelOpzioni.Top + panelOpzioni.Height + CInt(10 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
            End If

            panelOpzioni2.Top = lngOK
            panelOpzioni2.Left = (MaxLeft - panelOpzioni2.Width) / 2

            ' The button panel is centred vertically beside the sort panel, 15 scaled pixels to
            ' its right, and MaxLeft then grows to include it.
            PanelBtn.Top = panelOrdine.Top + ((panelOrdine.Height - PanelBtn.Height) / 2)
            PanelBtn.Left = panelOrdine.Left + panelOrdine.Width + (15 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)

            MaxLeft = Math.Max(MaxLeft, PanelBtn.Left + PanelBtn.Width)

            ' The web grid is centred last, against the widened MaxLeft, and becomes the object
            ' the progress bar is placed under.
            gridWebCampi.Left = (MaxLeft - gridWebCampi.Width) / 2
            LastObj = gridWebCampi
        ElseIf MascheraDaAprire = "WEB" Then

            ' The web layout lines the category caption and its two value controls up at the left,
            ' then centres the grid and puts the buttons to its right.
            lblCategoria.Left = 20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
            txtCategoria.Left = lblCategoria.Left + lblCategoria.Width + CInt(20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            cmbCategoria.Left = txtCategoria.Left

            If txtCategoria.Left + txtCategoria.Width > MaxLeft Then
                MaxLeft = txtCategoria.Left + txtCategoria.Width
            ElseIf cmbCategoria.Left + cmbCategoria.Width > MaxLeft Then
                MaxLeft = cmbCategoria.Left + cmbCategoria.Width
            End If

            If gridWebCampi.Width + CInt(20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo) > MaxLeft Then
                MaxLeft = gridWebCampi.Width + CInt(20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            End If

            gridWebCampi.Left = (MaxLeft - gridWebCampi.Width) / 2
            ' Sets the panel top to half of (grid bottom minus two button heights plus 10 scaled
            ' pixels). With the grid ending at 500, buttons 30 high and a factor of 1, this gives
            ' (500 - 60 + 10) / 2 = 225.
            PanelBtn.Top = ((gridWebCampi.Top + gridWebCampi.Height) - (btnAnnulla.Height * 2) + (10 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)) / 2
            PanelBtn.Left = gridWebCampi.Left + gridWebCampi.Width + (15 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
        Else
            ' In the search layout the buttons go 20 scaled pixels under the last filter row,
            ' centred, and the progress bar goes under them.
            PanelBtn.Top = LastObj.Top + LastObj.Height + CInt(20 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
            PanelBtn.Left = (MaxLeft - PanelBtn.Width) / 2

            LastObj = PanelBtn
        End If

        ' ALLINEA ULTIMO OGGETTO 
        With ProgressExport
            ' The progress bar sits 20 scaled pixels under whichever object each mode left in
            ' LastObj and spans MaxLeft.
            .Top = LastObj.Top + LastObj.Height + CInt(20 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
            .Left = 10 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
            .Width = MaxLeft
        End With
        ' The form size follows the content: 20 scaled pixels wider than MaxLeft, and 45 scaled
        ' pixels below the progress bar.
        Me.Width = MaxLeft + (20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
        Me.Height = ProgressExport.Top + ProgressExport.Height + (45 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)

        ' A form taller than the monitor's working area is cut to that height and scrolls instead.
        If Me.Height > Configurazioni.MyUiScale.ActiveMonitor.WorkingArea.Height Then
            Me.Height = Configurazioni.MyUiScale.ActiveMonitor.WorkingArea.Height
            Me.AutoScroll = True
        Else
            Me.AutoScroll = False
        End If

        ' The background is set only when the configured path is non-empty and the file exists.
        If ConfigurazioniSoftware.CurrentOptions.FileSfondo.Length > 0 AndAlso FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.CurrentOptions.FileSfondo) = True Then
            Me.BackgroundImage = Image.FromFile(ConfigurazioniSoftware.CurrentOptions.FileSfondo)
        End If

        ' Aligns the toolbar tooltip area with the right edge of the final form width, so this
        ' must follow the width calculation.
        tlbStandard.ToolTip.Left = Me.Width - tlbStandard.ToolTip.Width
        tlbStandard.ToolTip.Height = tlbStandard.Height

        Me.CenterToActiveScreen()
    End Sub

    ''' <summary>
    ''' Builds the field publication grid over dtWebCampi, after merging in the Pubblica flags saved
    ''' for this Collezione.
    ''' </summary>
    Private Sub DefinizioneGridWeb()
        Dim item1 As C1.Win.C1TrueDBGrid.ValueItem
        Dim item2 As C1.Win.C1TrueDBGrid.ValueItem

        ' The settings file is named after Collezione under PercorsoFilesWeb. When it is missing,
        ' every row keeps Pubblica True.
        If FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesWeb & Me.Collezione & ".xml") Then
            Dim dsImpostazioni As New DataSet
            dsImpostazioni.ReadXml(ConfigurazioniSoftware.PercorsoFilesWeb & Me.Collezione & ".xml")
            Dim dtImpostazioni As DataTable = dsImpostazioni.Tables(0)

            For Each dr As DataRow In dtWebCampi.Rows
                ' Looks up the saved row with the same Codice. Only a single match is used: zero
                ' or several matches leave the row's current flag, and a saved DBNull counts as
                ' False.
                Dim dvImpostazioni As New DataView(dtImpostazioni, "Codice = '" & dr.Item("Codice").ToString & "'", String.Empty, DataViewRowState.CurrentRows)
                If dvImpostazioni.Count = 1 Then
                    If dvImpostazioni.Item(0).Row("Pubblica") Is DBNull.Value Then
                        dr.Item("Pubblica") = False
                    Else
                        dr.Item("Pubblica") = dvImpostazioni.Item(0).Row("Pubblica")
                    End If
                End If
                dvImpostazioni.Dispose()
            Next

            dtImpostazioni.Dispose()
            dsImpostazioni.Dispose()
        End If

        With gridWebCampi_colCodice
            .DataField = "Codice"
            .Visibile = False
        End With

        With gridWebCampi_colNome
            .IndiceDescrizione = 24
            .DataField = "Descrizione"
            .Allineamento = MyDataGridTextColumn.valAllineamento.Sinistra
            .Locked = True
            .Width = Configurazioni.MyUiScale.ActiveMonitor.Bounds.Width * 0.3
        End With

        ' The Pubblica column shows the ON and OFF images from imlCheck for the values True and
        ' False, instead of the Boolean text.
        item1 = New C1.Win.C1TrueDBGrid.ValueItem
        item2 = New C1.Win.C1TrueDBGrid.ValueItem
        item1.Value = "True"
        item1.DisplayValue = ConfigurazioniSoftware.imlCheck.Images.Item("ON")
        item2.Value = "False"
        item2.DisplayValue = ConfigurazioniSoftware.imlCheck.Images.Item("OFF")

        With gridWebCampi_colPubblica
            .DataField = "Pubblica"
            .IndiceDescrizione = 708
            .ValueItems.Values.Add(item1)
            .ValueItems.Values.Add(item2)
        End With

        ' IMPOSTAZIONI COLLEZIONE 
        With gridWebCampi
            .AllowAddNew = False
            .AllowDelete = False
            .VScrollBar.Style = C1.Win.C1TrueDBGrid.ScrollBarStyleEnum.Automatic
            .HScrollBar.Style = C1.Win.C1TrueDBGrid.ScrollBarStyleEnum.Automatic
            .MaxRow = dtWebCampi.Rows.Count + 1
            .Columns.Add(gridWebCampi_colCodice)
            .Columns.Add(gridWebCampi_colNome)
            .Columns.Add(gridWebCampi_colPubblica)
            .Width = Configurazioni.MyUiScale.ActiveMonitor.Bounds.Width * 0.12
        End With
        Me.Controls.Add(gridWebCampi)
        ' Sorting by Ordine and then Codice sets both the grid order and the order in which
        ' btnOK_Click collects CampiToExport.
        dvWebCampi = New DataView(dtWebCampi, String.Empty, "Ordine,Codice", DataViewRowState.CurrentRows)
        gridWebCampi.SetDataBinding(dvWebCampi, String.Empty, True)
    End Sub

    Private Sub btnAnnulla_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    Private Sub tlbBtnHelp_Click(ByVal sender As Object, ByVal e As EventArgs)
        FunzioniToolbar("HELP")
    End Sub
    ''' <summary>
    ''' Only HELP is handled. It opens the topic for the current mode, in Italian when LinguaUtente
    ''' is ITALIANO and in English otherwise; a mode outside the three listed opens nothing.
    ''' </summary>
    Private Sub FunzioniToolbar(ByVal CodiceFunzione As String)

        Select Case CodiceFunzione
            Case "HELP"
                Select Case MascheraDaAprire
                    Case "RICERCA"
                        If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                            ConfigurazioniSoftware.Help_Avvia("Filtri di Ricerca")
                        Else
                            ConfigurazioniSoftware.Help_Avvia("Search Filters")
                        End If
                    Case "EXPORT"
                        If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                            ConfigurazioniSoftware.Help_Avvia("Filtri di Esportazione")
                        Else
                            ConfigurazioniSoftware.Help_Avvia("Exportation Filters")
                        End If
                    Case "WEB"
                        If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                            ConfigurazioniSoftware.Help_Avvia("Filtri di Pubblicazione")
                        Else
                            ConfigurazioniSoftware.Help_Avvia("Postings Filters")
                        End If
                End Select
        End Select
    End Sub


#Region " Ordinamento TreeView "
    ''' <summary>
    ''' Moves the selected node from the available tree to the sort tree by appending a clone and
    ''' removing the original, so the sort order follows the order of clicks.
    ''' </summary>
    Private Sub btnOrdineAggiungi_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        If tvwCampi.SelectedNode IsNot Nothing Then
            tvwOrdine.Nodes.Add(tvwCampi.SelectedNode.Clone)
            ' Counted before the removal, a value of 1 means the available tree is about to empty,
            ' so a blank node is added to it. Otherwise a blank placeholder at the top of the sort
            ' tree is dropped, now that a real node is there.
            If tvwCampi.Nodes.Count = 1 Then
                tvwCampi.Nodes.Add(String.Empty)
            ElseIf tvwOrdine.Nodes.Item(0).Text.Length = 0 Then
                tvwOrdine.Nodes.Item(0).Remove()
            End If

            ' Removing the original and clearing both selections means a second click does nothing
            ' until a new node is chosen.
            tvwCampi.SelectedNode.Remove()
            tvwCampi.SelectedNode = Nothing
            tvwOrdine.SelectedNode = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Mirrors the add button. It moves the selected sort node back to the end of the available
    ''' tree, with the same blank-node handling in the opposite direction.
    ''' </summary>
    Private Sub btnOrdineRimuovi_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        If tvwOrdine.SelectedNode IsNot Nothing Then
            tvwCampi.Nodes.Add(tvwOrdine.SelectedNode.Clone)
            If tvwOrdine.Nodes.Count = 1 Then
                tvwOrdine.Nodes.Add(String.Empty)
            ElseIf tvwCampi.Nodes.Item(0).Text.Length = 0 Then
                tvwCampi.Nodes.Item(0).Remove()
            End If

            tvwOrdine.SelectedNode.Remove()
            tvwOrdine.SelectedNode = Nothing
            tvwCampi.SelectedNode = Nothing
        End If

    End Sub

#End Region

#Region " GESTIONE WEB "

    ''' <summary>
    ''' Allows only A to Z, the top-row digits, the keypad digits and Backspace, and stores the
    ''' decision for the KeyPress event that follows.
    ''' </summary>
    Private Sub cmbCategoria_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs)
        ' Convalida dell'immissione dei dati 
        AccettaChar = True
        If (e.KeyCode < Keys.A OrElse e.KeyCode > Keys.Z) AndAlso _
            (e.KeyCode < Keys.D0 OrElse e.KeyCode > Keys.D9) AndAlso _
            (e.KeyCode < Keys.NumPad0 OrElse e.KeyCode > Keys.NumPad9) AndAlso _
            e.KeyCode <> Keys.Back Then
            AccettaChar = False
        End If
    End Sub

    Private Sub cmbCategoria_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs)
        If AccettaChar Then
            e.KeyChar = e.KeyChar
        Else
            ' A rejected key has its character overwritten unless it is an underscore, which
            ' passes even though its key failed the KeyDown test.
            If e.KeyChar <> "_" Then e.KeyChar = String.Empty
        End If
    End Sub

#End Region


#Region " ESPORTAZIONE "

    ''' <summary>
    ''' Collects the checked filter rows into the three dictionaries, asks GetFilters for the
    ''' matching rows, then searches or exports according to MascheraDaAprire. The dictionaries are
    ''' cleared first, so pressing OK again after an empty result starts clean.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim strOptions As New System.Text.StringBuilder

        collFiltri_Esatti.Clear()
        collFiltri_GridCombo.Clear()
        collFiltri_Parziali.Clear()

        ' Unchecked rows add nothing, whatever their value controls hold.
        For Each chk As MyCheck_Filtro In chkFiltro_Collection
            If chk.Checked Then
                Select Case chk.Tag.ToString
                    Case "CHECK"
                        If DirectCast(chk.ObjCollegato, MyCheckBox).Checked = False Then
                            strOptions.Append("NOT ")
                        End If
                        strOptions.Append("[" & chk.DataField & "]")
                        strOptions.Append(" AND ")
                        If DirectCast(chk.ObjCollegato, MyCheckBox).Checked Then
                            ' The value is Y or N from the linked check box, so a checked filter
                            ' row always filters, in either state.
                            collFiltri_Esatti.Add("@#@" & chk.DataField, "Y")
                        Else
                            collFiltri_Esatti.Add("@#@" & chk.DataField, "N")
                        End If
                    Case "COMBO", "TESTO"
                        ' SelectedValue must be an Integer from the type list. For combo rows 0
                        ' reads the value combo; text rows only offer 1.
                        Select Case DirectCast(chk.ObjTipoRicerca.SelectedValue, Integer)
                            Case 0  ' Coincidenza Esatta 
                                ' No selection (index -1) adds no condition.
                                If chk.ObjTipoRicerca.ObjCombo.SelectedIndex <> -1 Then
                                    strOptions.Append("[" & chk.DataField & "] = '" & chk.ObjTipoRicerca.ObjCombo.Text.Trim.Replace("'", "''") & "'")
                                    strOptions.Append(" AND ")
                                    collFiltri_Esatti.Add(chk.DataField, chk.ObjTipoRicerca.ObjCombo.Text.Trim)
                                End If
                            Case 1  ' Coincidenza Parziale 
                                ' An empty or all-blank text adds no condition.
                                If chk.ObjTipoRicerca.ObjTextBox.Text.Trim.Length > 0 Then
                                    collFiltri_Parziali.Add(chk.DataField, chk.ObjTipoRicerca.ObjTextBox.Text.Trim.Replace("'", "''"))
                                End If
                        End Select
                    ' Date rows read the two boxes inside the linked panel; with neither bound
                    ' set, the row adds nothing.
                    Case "DATA"
                        Dim strTemp As String = String.Empty

                        For Each currControl As Control In DirectCast(chk.ObjCollegato, Configurazioni.MyPanel).Controls
                            If TypeOf (currControl) Is Configurazioni.MyDateBox Then
                                Dim currDateBox As Configurazioni.MyDateBox = currControl

                                ' 2014 - NOV 
                                ' If the user didn't specify any data, let's skip it 
                                If currDateBox.Text <> currDateBox.NoDataValue Then
                                    ' Builds "[Field] >= #from# AND [Field] <= #to# AND " from
                                    ' whichever bounds are set. The lower bound uses the date at
                                    ' midnight and the upper bound the full value, including its
                                    ' time.
                                    Select Case currDateBox.Tag.ToString
                                        Case "DATA-DA"
                                            ' Passing the invariant DateTimeFormat makes {0} use
                                            ' the invariant month/day/year pattern with time,
                                            ' whatever the user's culture.
                                            strTemp &= String.Format(Globalization.CultureInfo.InvariantCulture.DateTimeFormat, "[" & chk.DataField & "] >= #{0}#", currDateBox.Value.Date)
                                            strTemp &= " AND "
                                        Case "DATA-A"
                                            strTemp &= String.Format(Globalization.CultureInfo.InvariantCulture.DateTimeFormat, "[" & chk.DataField & "] <= #{0}#", currDateBox.Value)
                                            strTemp &= " AND "
                                    End Select
                                End If
                            End If
                        Next

                        If strTemp.Length > 0 Then
                            ' Substring drops the last four characters of the final " AND ", so
                            ' "[D] >= #x# AND " is stored as "[D] >= #x# ". The #@# prefix marks
                            ' the key as a finished expression with an empty value.
                            collFiltri_Esatti.Add("#@#" & strTemp.Substring(0, strTemp.Length - 4), String.Empty)
                        End If

                    Case "GRID-COMBO"
                        If DirectCast(chk.ObjCollegato, MyComboBox).SelectedIndex <> -1 Then
                            ' Grid rows are grouped by the integer before "@", so conditions from
                            ' columns that share a Tag collect under one key.
                            Dim intTag As Integer = Integer.Parse(DirectCast(chk.ObjCollegato, MyComboBox).DataField.Split("@"c)(0))
                            Dim strFilter As String = String.Empty
                            ' Any existing condition is taken out and re-added with this one
                            ' appended: first "Colore = 'Rosso'", then "Colore = 'Rosso' AND
                            ' Taglia = 'M'".
                            If collFiltri_GridCombo.ContainsKey(intTag) Then
                                strFilter = collFiltri_GridCombo.Item(intTag) & " AND "
                                collFiltri_GridCombo.Remove(intTag)
                            End If
                            strFilter &= DirectCast(chk.ObjCollegato, MyComboBox).DataField.Split("@"c)(1) & " = '" & DirectCast(chk.ObjCollegato, MyComboBox).Text.Replace("'", "''") & "'"
                            collFiltri_GridCombo.Add(intTag, strFilter)
                        End If
                End Select
            End If
        Next

        ' Every mode filters the same way; only what follows depends on the mode.
        Dim dvArticoli As DataView = ConfigurazioniSoftware.GetFilters(CatalogoSelezionato.Codice, dtArticoli, collFiltri_Esatti, collFiltri_GridCombo, collFiltri_Parziali)

        ' Export saves the options and the catalog before testing for an empty result, so they
        ' persist even when nothing is exported.
        If MascheraDaAprire = "EXPORT" Then

            Dim strSort As New System.Text.StringBuilder
            ' The blank node that stands in for an emptied tree is a plain TreeNode without a field.
            For Each nodo As TreeNode In tvwOrdine.Nodes
                If nodo.Tag IsNot Nothing Then strSort.Append("[" & nodo.Tag.ToString & "],")
            Next
            ' Drops the trailing comma: two nodes give "[A],[B]," and then "[A],[B]". With no
            ' field nodes the string stays empty and the view is left unsorted.
            If strSort.Length > 0 Then strSort.Remove(strSort.Length - 1, 1)

            If GestioneFoto Then
                ' An emptied box keeps the percentage as it was.
                If txtImmaginePerc.Text.Length > 0 Then ConfigurazioniSoftware.CurrentOptions.ImmagineDimensionePerc = Integer.Parse(txtImmaginePerc.Text)
                ConfigurazioniSoftware.CurrentOptions.HasImmagineDestra = chkImmagineDestra.Checked
            End If
            ' This flag and the image options are saved by CurrentOptions.Save whether or not the
            ' export then runs.
            ConfigurazioniSoftware.CurrentOptions.HasBlankFields = chkStampaBlank.Checked
            ConfigurazioniSoftware.CurrentOptions.Save()

            Dim currCatalogo As New Cataloghi
            currCatalogo.ConfigurazioniSoftware = ConfigurazioniSoftware
            ' An emptied page-break box is written back as 0 before parsing, so Integer.Parse
            ' always gets a number.
            If txtSaltoPagina.Text.Length = 0 Then txtSaltoPagina.Text = "0"
            CatalogoSelezionato.ExcelSaltoPagina = Integer.Parse(txtSaltoPagina.Text)
            currCatalogo.Save(CatalogoSelezionato)

            ' When nothing matches, a warning is shown and the dialog stays open so the filters
            ' can be changed.
            If dvArticoli.Count = 0 Then
                MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(136), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            Me.Cursor = Cursors.WaitCursor

            dvArticoli.Sort = strSort.ToString

            ' 2017/09/01
            ' AGGIUNGE I CAMPI, CHE POSSONO ESSERE ESPORTATI 
            Dim CampiToExport As New List(Of String)
            ' Only fields whose Pubblica flag is True in the grid are exported, in the grid's
            ' Ordine and Codice order; a DBNull flag counts as not published.
            For Each drv As DataRowView In dvWebCampi
                If drv.Item("Pubblica") IsNot DBNull.Value AndAlso DirectCast(drv.Item("Pubblica"), Boolean) Then
                    CampiToExport.Add(drv.Item("Codice").ToString)
                End If
            Next

            ' The maximum is the number of filtered rows; frmElaborazioneContinua adds one per
            ' event and stops at that maximum.
            ProgressExport.Value = 0
            ProgressExport.Maximum = dvArticoli.Count
            ProgressExport.Visible = True

            ' OGGETTO  MIO PERSONALE DI ESPORTAZIONE PER LA COLLEZIONE
            With EsportaCollezione
                ' Every input the exporter uses is copied in before EsportaCollezione starts the
                ' work.
                .ConfigurazioniSoftware = Me.ConfigurazioniSoftware
                .Collezione = Me.Collezione
                .GestioneFoto = Me.GestioneFoto
                .collTitoli = collTitoli
                .collTabelle = collTabelle
                .collSort_Tabelle = collSort_Tabelle
                .dvArticoli = dvArticoli
                .Catalogo = CatalogoSelezionato
                .CatalogoStruttura = CatalogoStruttura
                .GestioneArchivi = GestioneArchivi
                .CampiToExport = CampiToExport
                .ExportTo = Me.ExportTo
                ' INIZIALIZZA ESPORTAZIONE 
                .EsportaCollezione()
            End With

            ' Saves the current Pubblica flags with their schema, so DefinizioneGridWeb restores
            ' them for this Collezione next time.
            dsWebCampi.WriteXml(ConfigurazioniSoftware.PercorsoFilesWeb & Me.Collezione & ".xml", XmlWriteMode.WriteSchema)
        Else
            ' In RICERCA an empty result keeps the dialog open with a warning; otherwise
            ' bSeleziona is set and the form closes. In other modes OK only fills the public
            ' filter dictionaries and runs GetFilters, and the form stays open.
            If MascheraDaAprire = "RICERCA" Then
                If dvArticoli.Count = 0 Then
                    MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(136), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If

                bSeleziona = True
                Me.Close()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs on each ContinuaElaborazione event. It advances the bar by one but never past its
    ''' maximum, so with Maximum 3 a fourth event leaves it at 3; Refresh repaints it at once.
    ''' </summary>
    Private Sub frmElaborazioneContinua()

        If ProgressExport.Maximum > ProgressExport.Value Then
            ProgressExport.Value += 1
        End If
        ProgressExport.Refresh()
    End Sub
    ''' <summary>
    ''' On ElaborazioneTerminata the bar is filled and the dialog closes.
    ''' </summary>
    Private Sub frmElaborazioneTerminata()

        ProgressExport.Value = ProgressExport.Maximum
        Me.Close()
    End Sub

#End Region

    ''' <summary>
    ''' Selects the dialog mode; the code recognises EXPORT, RICERCA and WEB. Form_Load reads it, so
    ''' it must be set before the form is shown.
    ''' </summary>
    Public Property MascheraDaAprire As String
        Set(ByVal Value As String)
            If Value <> _MascheraDaAprire Then
                _MascheraDaAprire = Value
            End If
        End Set
        Get
            Return _MascheraDaAprire
        End Get
    End Property

    ''' <summary>
    ''' Names the web settings XML file that DefinizioneGridWeb reads and that is written after an
    ''' export; it is also passed on to the exporter.
    ''' </summary>
    Public Property Collezione As String
        Set(ByVal Value As String)
            If Value <> _Collezione Then
                _Collezione = Value
            End If
        End Set
        Get
            Return _Collezione
        End Get
    End Property

    ''' <summary>
    ''' Adds the image options panel in export mode and is copied to the exporter.
    ''' </summary>
    Public Property GestioneFoto() As Boolean
        Get
            Return _GestioneFoto
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _GestioneFoto Then
                _GestioneFoto = Value
            End If
        End Set
    End Property

    Public Property ArticoloEvidenziato As Integer
        Get
            Return _ArticoloEvidenziato
        End Get
        Set(ByVal Value As Integer)
            _ArticoloEvidenziato = Value
        End Set
    End Property
End Class
