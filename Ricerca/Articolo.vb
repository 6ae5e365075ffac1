' Shows the rows of dvRicerca for one catalog in a sortable grid with a search panel, and reports
' the chosen row by raising ItemOpen with its Codice value, or -1 from btnAnnulla. The caller sets
' the public properties and then calls Initialize, which reads them to build the panel, the grid
' columns and the event wiring. Keys typed in txtRicerca build strRicerca, a 300 ms timer
' debounces them, and ApplySearchFilter joins AdvancedFiltersString with a LIKE clause on the sort
' field into the view's RowFilter. Sort changes pass through Ricerca_Sorting, which resets the
' text search and saves the field as the catalog's LastSort. Photo thumbnails are cached on disk
' and loaded into the view on a background task.
Imports Configurazioni
Imports FunzioniComuni
Imports Telerik.WinControls.UI
Imports Telerik.WinControls.UI.Data

Public Class Articolo

    ''' <summary>
    ''' Only the designer setup runs here. Initialize must be called after ConfigurazioniSoftware,
    ''' dvRicerca, CatalogoSelezionato, CatalogoStruttura, collTitoli and LayoutType are set,
    ''' because it reads all of them.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region " Definizione Variabili "

    ''' <summary>
    ''' Supplies language texts, file paths, options and GetFilters. Initialize reads it from its
    ''' first steps, so a Nothing value fails there.
    ''' </summary>
    Private _ConfigurazioniSoftware As ConfigurazioniSoftware
    Property ConfigurazioniSoftware() As ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get
        Set(ByVal Value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = Value
        End Set
    End Property

    ''' <summary>
    ''' Carries the Codice value of the chosen row. btnAnnulla raises it with -1 instead of a row
    ''' code, so a handler has to tell that value apart from a real item.
    ''' </summary>
    Public Event ItemOpen(ByVal ItemID As Integer)

    ''' <summary>
    ''' Its dtGestioneGlobale table is the source that RefreshDataSource passes to GetFilters to
    ''' rebuild dvRicerca. FILTRA also hands the whole object on to the Parametri dialog.
    ''' </summary>
    Private _GestioneArchivi As Archivi
    Public Property GestioneArchivi As Archivi
        Get
            Return Me._GestioneArchivi
        End Get
        Set
            Me._GestioneArchivi = Value
        End Set
    End Property

    Private _NomeArchivio As String
    Public Property NomeArchivio As String
        Get
            Return Me._NomeArchivio
        End Get
        Set
            Me._NomeArchivio = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed unchanged to the Parametri dialog opened by the FILTRA command.
    ''' </summary>
    Private _frmChiamante As System.Windows.Forms.Control
    Public Property frmChiamante As System.Windows.Forms.Control
        Get
            Return Me._frmChiamante
        End Get
        Set
            Me._frmChiamante = Value
        End Set
    End Property

    ''' <summary>
    ''' The three filter dictionaries are passed together to GetFilters to rebuild dvRicerca. FILTRA
    ''' replaces them with the dialog's dictionaries, and btnFiltriAzzera clears them in place. Any
    ''' other holder of the same instances sees them emptied too.
    ''' </summary>
    Private _collFiltri_Esatti As New System.Collections.Generic.Dictionary(Of String, String)
    Public Property collFiltri_Esatti As Dictionary(Of String, String)
        Get
            Return Me._collFiltri_Esatti
        End Get
        Set
            Me._collFiltri_Esatti = Value
        End Set
    End Property

    Private _collFiltri_GridCombo As New Dictionary(Of Integer, String)
    Public Property collFiltri_GridCombo As Dictionary(Of Integer, String)
        Get
            Return Me._collFiltri_GridCombo
        End Get
        Set
            Me._collFiltri_GridCombo = Value
        End Set
    End Property

    Private _collFiltri_Parziali As New Dictionary(Of String, String)
    Public Property collFiltri_Parziali As Dictionary(Of String, String)
        Get
            Return Me._collFiltri_Parziali
        End Get
        Set
            Me._collFiltri_Parziali = Value
        End Set
    End Property


    ''' <summary>
    ''' Holds the RowFilter that GetFilters produced after FILTRA. Each text search is ANDed onto
    ''' it, and sort or search-type changes restore the view's RowFilter to exactly this string.
    ''' btnFiltriAzzera empties it.
    ''' </summary>
    Private AdvancedFiltersString As String = String.Empty

    Private ReadOnly FunzioniStringhe As New FormattaStringhe
    Private ReadOnly FunzioniFiles As New GestioneFiles

    ''' <summary>
    ''' The text to search for. KeyDown builds it before the typed character reaches the box, so it
    ''' already includes that character, and the debounce timer later copies it back from
    ''' PendingSearchText.
    ''' </summary>
    Private strRicerca As String = String.Empty

    ''' <summary>
    ''' Maps a column name ("C" plus the field's Codice) to its header text. String columns appear
    ''' only when a key exists. Double, Date and Boolean columns index it directly, so each such
    ''' column needs an entry or DefinizioneGrid throws KeyNotFoundException.
    ''' </summary>
    Private _collTitoli As New Dictionary(Of String, String)
    Public Property collTitoli As Dictionary(Of String, String)
        Get
            Return Me._collTitoli
        End Get
        Set
            Me._collTitoli = Value
        End Set
    End Property

    ''' <summary>
    ''' The view the grid is bound to. Its Sort holds the current sort and its RowFilter the current
    ''' filters. RefreshDataSource and FILTRA replace the whole view, and every count shown in
    ''' txtRecord is read from it.
    ''' </summary>
    Private _dvRicerca As DataView
    Public Property dvRicerca As DataView
        Get
            Return Me._dvRicerca
        End Get
        Set
            Me._dvRicerca = Value
        End Set
    End Property

    ''' <summary>
    ''' Its Codice names the photo folders and the settings key for column widths. HasFoto,
    ''' RicercaFotoPerc, ShowID, LastSort and RicercaCampiNotVisible shape the grid. Ricerca_Sorting
    ''' writes LastSort and saves the object through Cataloghi.
    ''' </summary>
    Private _CatalogoSelezionato As New CatalogoClass
    Public Property CatalogoSelezionato As CatalogoClass
        Get
            Return Me._CatalogoSelezionato
        End Get
        Set
            Me._CatalogoSelezionato = Value
        End Set
    End Property

    ''' <summary>
    ''' Each entry's Codice maps to the column "C" &amp; Codice of dvRicerca. DefinizioneGrid adds
    ''' grid columns in this list's order and skips entries whose column is absent from the table.
    ''' </summary>
    Private _CatalogoStruttura As New List(Of CampoClass)
    Property CatalogoStruttura As List(Of CampoClass)
        Get
            Return Me._CatalogoStruttura
        End Get
        Set
            Me._CatalogoStruttura = Value
        End Set
    End Property


    ''' <summary>
    ''' The column the text search filters on. Only Ricerca_Sorting sets it, to the sort field
    ''' without brackets or DESC. While it is Nothing, txtRicerca_KeyDown changes no flags.
    ''' </summary>
    Private CampoRicerca As String
    ''' <summary>
    ''' Set by txtRicerca_KeyDown for each key. KeyPress reads it to swallow the character when it
    ''' is False.
    ''' </summary>
    Private bAccettaChar As Boolean
    ''' <summary>
    ''' True when the current key should restart the search timer. Escape, Enter and an unset
    ''' CampoRicerca leave it at its previous value.
    ''' </summary>
    Private bRicerca As Boolean


    ''' <summary>
    ''' The ID column reads the Codice field, and the two image columns show Foto_Image and
    ''' Foto_Image2. These fields are kept so that FunzioniToolbar can recognise them by reference.
    ''' </summary>
    Private ReadOnly gridRicerca_NEW As New MyDataGrid_New
    Private ReadOnly gridRicerca_colImage_NEW As New MyDataGridImageColumn_New
    Private ReadOnly gridRicerca_colImage2_NEW As New MyDataGridImageColumn_New
    Private ReadOnly gridRicerca_colID_New As New MyDataGridNumericColumn_New

    Private ReadOnly panelRicerca As New MyPanel
    Private ReadOnly lblRicerca As New MyLabel(0.8)
    Private ReadOnly lblRicercaText As New MyLabel(0.8)
    Private ReadOnly lblRicercaTipo As New MyLabel(0.8)
    Private ReadOnly cmbSort As New MyComboBox(0.7)
    Private ReadOnly txtRicerca As New MyTextBox(0.7)
    Private ReadOnly cmbRicercaTipo As New MyComboBox(0.7)

    Private ReadOnly btnFiltriAzzera As New MyButton(1)
    Private ReadOnly lblRecord As New MyLabel(0.8)
    Private ReadOnly txtRecord As New MyLabel(0.8)


#End Region


    ''' <summary>
    ''' Set to the first string or date column that DefinizioneGrid adds. Initialize uses it as the
    ''' sort only when neither LastSort nor SearchSort applies.
    ''' </summary>
    Private strGridSort As String = String.Empty
    ''' <summary>
    ''' Holds the sort string returned by the Parametri dialog. Initialize tries it before
    ''' strGridSort, and FILTRA passes it back into the dialog.
    ''' </summary>
    Private SearchSort As String = String.Empty
    ''' <summary>
    ''' Maps field name to header text in column order, starting with "Codice". It becomes cmbSort's
    ''' item list, so every item value is a bare field name. Dictionary.Add throws if the same field
    ''' is added twice.
    ''' </summary>
    Private ReadOnly collIntestazioni As New Dictionary(Of String, String)

    Private ReadOnly btnOK As New MyButton(1)
    Private ReadOnly btnAnnulla As New MyButton(1)

    ''' <summary>
    ''' The field and direction last handled by Ricerca_Sorting. Its reset and save run only when
    ''' one of these differs, so clearing LastSortingField forces them to run again.
    ''' </summary>
    Private LastSortingField As String = String.Empty
    Private LastSortingDirection As String = String.Empty

    ''' <summary>
    ''' True when the layout is not CurrentRecord and the control is wider than 60% of the active
    ''' monitor. For example, on a 1920 px monitor the threshold is 1152 px. The search panel then
    ''' sits left of the grid instead of being centred.
    ''' </summary>
    Private HasPanelRicercaSinistra As Boolean

    Private _LayoutType As Configurazioni.Enums.GestioneArchiviLayout
    Public Property LayoutType As Configurazioni.Enums.GestioneArchiviLayout
        Get
            Return Me._LayoutType
        End Get
        Set
            Me._LayoutType = Value
        End Set
    End Property

    ''' <summary>
    ''' Recorded at the end of Initialize. ResizeForm does nothing while it is zero.
    ''' </summary>
    Private OriginalWidth As Integer
    ''' <summary>
    ''' A timer with a Tick event, so the filter runs on the UI thread. Each key stops and restarts
    ''' it, so the filter is applied only 300 ms after the last key.
    ''' </summary>
    Private ReadOnly SearchDebounceTimer As New Timer
    Private PendingSearchText As String = String.Empty
    ''' <summary>
    ''' Stops ApplySearchFilter from re-entering itself while it sets RowFilter.
    ''' </summary>
    Private IsApplyingDebouncedSearch As Boolean = False
    ''' <summary>
    ''' Set to False while gridRicerca_SortChanging moves cmbSort to the clicked field, so
    ''' cmbSort_SelectedIndexChanged does not apply the same sort a second time.
    ''' </summary>
    Private HasSortChange As Boolean = True
    ''' <summary>
    ''' Builds the whole control in order. It creates the panel controls with row and column slots,
    ''' builds the grid columns, applies the standard object configuration, places the controls in
    ''' pixels from the positions that result, binds the data and picks the starting sort. Layout
    ''' and grid updates stay suspended until the end.
    ''' </summary>
    Public Overloads Sub Initialize()

        Me.SuspendLayout()

        Me.panelRicerca.SuspendLayout()

        ' Matched by EndUpdate at the end of Initialize. Column and row-height changes in between
        ' are applied to the grid in one pass.
        Me.gridRicerca_NEW.BeginUpdate()

        SearchDebounceTimer.Interval = 300
        SearchDebounceTimer.Stop()
        SearchDebounceTimer.Enabled = False
        AddHandler SearchDebounceTimer.Tick, AddressOf SearchDebounceTimer_Tick
        AddHandler txtRicerca.KeyDown, AddressOf txtRicerca_KeyDown
        AddHandler txtRicerca.KeyPress, AddressOf txtRicerca_KeyPress
        AddHandler cmbRicercaTipo.SelectedIndexChanged, AddressOf cmbRicercaTipo_SelectedIndexChanged
        AddHandler btnFiltriAzzera.Click, AddressOf btnFiltriAzzera_Click
        ' Stays hidden until the end of Initialize. Visible also gates the handlers of cmbSort and
        ' cmbRicercaTipo, so binding their DataSource and SelectedValue below does not start
        ' sorting or filtering early.
        Me.Visible = False

        If Me.LayoutType <> Configurazioni.Enums.GestioneArchiviLayout.CurrentRecord AndAlso Me.Width > CInt(MyUiScale.ActiveMonitor.Bounds.Width * 0.6) Then
            Me.HasPanelRicercaSinistra = True
        End If

        With Me.panelRicerca
            .PosizioneRiga = 1
            .BackColor = Me.BackColor
            Me.Controls.Add(Me.panelRicerca)
        End With


        With Me.lblRicerca
            .PosizioneRiga = 1
            .PosizioneColonna = 1
            .IndiceDescrizione = 799
            Me.panelRicerca.Controls.Add(Me.lblRicerca)
        End With

        ' Widths scale with the control. For example, with Me.Width 1000 the combo is 100 px wide
        ' with a 250 px list in CurrentRecord layout. In other layouts it is 100 px (side panel)
        ' or 300 px wide, with a 400 px list.
        With Me.cmbSort
            .PosizioneRiga = Me.lblRicerca.PosizioneRiga
            .PosizioneColonna = Me.lblRicerca.PosizioneColonna + 1
            .DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList
            .AutoSize = False
            Select Case Me.LayoutType
                Case Configurazioni.Enums.GestioneArchiviLayout.CurrentRecord
                    .Width = Me.Width * 0.1
                    .DropDownListElement.DropDownWidth = Me.Width * 0.25
                Case Else
                    If Me.HasPanelRicercaSinistra Then
                        .Width = Me.Width * 0.1
                    Else
                        .Width = Me.Width * 0.3
                    End If
                    .DropDownListElement.DropDownWidth = Me.Width * 0.4
            End Select
            ' Makes the autocomplete list at least as wide as the dropdown itself.
            .DropDownListElement.AutoCompleteSuggest.DropDownList.DropDownMinSize = New Size(.DropDownListElement.DropDownWidth, 0)
            Me.panelRicerca.Controls.Add(Me.cmbSort)
            AddHandler .SelectedIndexChanged, AddressOf Me.cmbSort_SelectedIndexChanged
        End With

        With Me.lblRicercaTipo
            .IndiceDescrizione = 800
            .PosizioneRiga = Me.lblRicerca.PosizioneRiga
            .PosizioneColonna = Me.cmbSort.PosizioneColonna + 1
            Me.panelRicerca.Controls.Add(Me.lblRicercaTipo)
        End With
        ' In CurrentRecord layout only the width is set here, so the dropdown width and its
        ' minimum size keep their defaults.
        With Me.cmbRicercaTipo
            .PosizioneRiga = Me.lblRicercaTipo.PosizioneRiga
            .PosizioneColonna = Me.lblRicercaTipo.PosizioneColonna + 1
            Select Case Me.LayoutType
                Case Configurazioni.Enums.GestioneArchiviLayout.CurrentRecord
                    .Width = Me.Width * 0.08
                Case Else
                    If Me.HasPanelRicercaSinistra Then
                        .Width = Me.Width * 0.05
                        .DropDownListElement.DropDownWidth = Me.Width * 0.15
                    Else
                        .Width = Me.Width * 0.2
                    End If
                    .DropDownListElement.AutoCompleteSuggest.DropDownList.DropDownMinSize = New Size(.DropDownListElement.DropDownWidth, 0)
            End Select
            .DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList
            Me.panelRicerca.Controls.Add(Me.cmbRicercaTipo)
        End With

        ' CurrentRecord layout keeps the search text on the first row after cmbRicercaTipo. Other
        ' layouts move it to a second row under lblRicerca.
        With Me.lblRicercaText
            .IndiceDescrizione = 815
            Select Case Me.LayoutType
                Case Configurazioni.Enums.GestioneArchiviLayout.CurrentRecord
                    .PosizioneRiga = Me.lblRicerca.PosizioneRiga
                    .PosizioneColonna = Me.cmbRicercaTipo.PosizioneColonna + 1
                Case Else
                    .PosizioneRiga = Me.lblRicerca.PosizioneRiga + 1
                    .PosizioneColonna = Me.lblRicerca.PosizioneColonna
            End Select
            Me.panelRicerca.Controls.Add(Me.lblRicercaText)
        End With
        With Me.txtRicerca
            Select Case Me.LayoutType
                Case Configurazioni.Enums.GestioneArchiviLayout.CurrentRecord
                    .Width = Me.Width * 0.2
                Case Else
                    If Me.HasPanelRicercaSinistra Then
                        .Width = Me.Width * 0.15
                    Else
                        .Width = Me.Width * 0.4
                    End If
            End Select
            Me.panelRicerca.Controls.Add(Me.txtRicerca)
        End With

        ' The two search types carry IDs 1 and 0. ApplySearchFilter casts the selected ID to
        ' RicercaTipoEnum, so these IDs must match that enum's Inizio and Contiene values.
        Dim Lista As New List(Of GenericListClass)

        Dim objString As New GenericListClass
        objString.ID = 1
        objString.Descrizione = Me.ConfigurazioniSoftware.DescrizioniInLingua(802)
        Lista.Add(objString)

        objString = New GenericListClass
        objString.ID = 0
        objString.Descrizione = Me.ConfigurazioniSoftware.DescrizioniInLingua(801)
        Lista.Add(objString)

        With Me.cmbRicercaTipo
            .DisplayMember = "Descrizione"
            .ValueMember = "ID"
            .DataSource = Lista
        End With

        Me.btnFiltriAzzera.IndiceDescrizione = 820
        Me.panelRicerca.Controls.Add(Me.btnFiltriAzzera)

        ' Adds the grid columns and the grid itself, and fills collIntestazioni and strGridSort.
        ' The cmbSort list and the sort choice below depend on these.
        Me.DefinizioneGrid()

        Me.ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        ' Loads a background image only when the options give a non-empty path and the file
        ' exists.
        If Me.ConfigurazioniSoftware.CurrentOptions.FileSfondo.Length > 0 AndAlso Me.FunzioniFiles.File.TestaEsistenza(Me.ConfigurazioniSoftware.CurrentOptions.FileSfondo) Then
            Me.BackgroundImage = Image.FromFile(Me.ConfigurazioniSoftware.CurrentOptions.FileSfondo)
        End If

        Me.panelRicerca.Top = 0
        With Me.txtRicerca
            ' txtRicerca is placed 5 px right of its label and 2 px higher. btnFiltriAzzera then
            ' follows 5 px to its right.
            .Left = Me.lblRicercaText.Left + Me.lblRicercaText.Width + 5
            .Top = Me.lblRicercaText.Top - 2
        End With
        With Me.btnFiltriAzzera
            .Left = Me.txtRicerca.Left + Me.txtRicerca.Width + 5
            .Top = Me.txtRicerca.Top
            If Me.LayoutType = Configurazioni.Enums.GestioneArchiviLayout.CurrentRecord Then
                .Width = Me.Width * 0.1
            Else
                ' Outside CurrentRecord the button stretches to cmbRicercaTipo's right edge, so
                ' both rows end at the same x. For example, with the combo at Left 400 and Width
                ' 200 and the button at Left 350, the button is 250 px wide.
                .Width = Me.cmbRicercaTipo.Left + Me.cmbRicercaTipo.Width - .Left
            End If
            .Height = Me.txtRicerca.Height
        End With
        If Me.LayoutType = Configurazioni.Enums.GestioneArchiviLayout.CurrentRecord Then
            Me.panelRicerca.Width = Me.btnFiltriAzzera.Left + Me.btnFiltriAzzera.Width + 15
        End If

        ' With a side panel, the grid starts 5 scaled pixels right of the panel and loses 15
        ' scaled pixels of width on the right. For example, a panel at 0 with width 300, a factor
        ' of 1 and Me.Width 1300 gives a grid at Left 305 that is 980 px wide.
        If Me.HasPanelRicercaSinistra Then
            Me.gridRicerca_NEW.Left = Me.panelRicerca.Left + Me.panelRicerca.Width + CInt(5 * MyGlobalScreen_Width_FattoreMoltiplicativo)
        Else
            ' Centres the panel. Math.Max keeps it at x 0 when the panel is wider than the
            ' control.
            Me.panelRicerca.Left = Math.Max(0, ((Me.Width - Me.panelRicerca.Width) / 2))
            Me.gridRicerca_NEW.Left = 10 * MyGlobalScreen_Width_FattoreMoltiplicativo
        End If
        Me.gridRicerca_NEW.Width = Me.Width - Me.gridRicerca_NEW.Left
        If Me.HasPanelRicercaSinistra Then
            With Me.gridRicerca_NEW
                .Width -= CInt(15 * MyGlobalScreen_Width_FattoreMoltiplicativo)

            End With
        End If
        With Me.gridRicerca_NEW
            .MasterTemplate.AllowAddNewRow = False
            ' The CurrentRecord layouts stack the grid 2 px under the panel. The others start it
            ' at the panel's top, because the panel is beside the grid or sized over its height
            ' later.
            Select Case Me.LayoutType
                Case Configurazioni.Enums.GestioneArchiviLayout.CurrentRecord, Configurazioni.Enums.GestioneArchiviLayout.CurrentRecordMulti, Configurazioni.Enums.GestioneArchiviLayout.CurrentRecordStorico
                    .Top = Me.panelRicerca.Top + Me.panelRicerca.Height + 2
                Case Else
                    .Top = Me.panelRicerca.Top
            End Select
            .EnableSorting = True
            .ReadOnly = True
        End With

        Select Case Me.LayoutType
            Case Configurazioni.Enums.GestioneArchiviLayout.CurrentRecord
                With Me.btnAnnulla
                    .Text = Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.ConfigurazioniSoftware.Constants.StandardDescriptions.Annulla)
                    .Top = Me.Height - .Height - 35 * MyGlobalScreen_Height_FattoreMoltiplicativo
                    .Left = Me.gridRicerca_NEW.Left + Me.gridRicerca_NEW.Width - .Width
                End With
                Me.Controls.Add(Me.btnAnnulla)
                AddHandler btnAnnulla.Click, AddressOf Me.btnAnnulla_Click
                With Me.btnOK
                    .Text = Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.ConfigurazioniSoftware.Constants.StandardDescriptions.OK)
                    .Top = Me.btnAnnulla.Top
                    .Left = Me.btnAnnulla.Left - .Width - 30 * MyGlobalScreen_Height_FattoreMoltiplicativo
                End With
                Me.Controls.Add(Me.btnOK)
                AddHandler btnOK.Click, AddressOf Me.btnOK_Click

                ' Fits the grid to whole rows above the buttons. For example, with btnAnnulla.Top
                ' 600, grid Top 60 and RowHeight 25, 540 / 25 gives 21.6, which floors to 21 rows,
                ' so the grid is 525 px high.
                Me.gridRicerca_NEW.Height = Math.Floor((Me.btnAnnulla.Top - Me.gridRicerca_NEW.Top) / Me.gridRicerca_NEW.TableElement.RowHeight) * Me.gridRicerca_NEW.TableElement.RowHeight

                AddHandler Me.gridRicerca_NEW.DoubleClick, AddressOf Me.gridRicerca_DoubleClick
                AddHandler Me.gridRicerca_NEW.KeyDown, AddressOf Me.gridRicerca_KeyDown
            ' In these layouts a single click raises ItemOpen, through the same handler that
            ' CurrentRecord wires to DoubleClick.
            Case Configurazioni.Enums.GestioneArchiviLayout.CurrentRecordMulti, Configurazioni.Enums.GestioneArchiviLayout.CurrentRecordStorico
                Me.gridRicerca_NEW.Height = Math.Floor((Me.Height - Me.gridRicerca_NEW.Top) / Me.gridRicerca_NEW.TableElement.RowHeight) * Me.gridRicerca_NEW.TableElement.RowHeight
                AddHandler Me.gridRicerca_NEW.Click, AddressOf Me.gridRicerca_DoubleClick
            Case Else
                ' Halves the photo row height that DefinizioneGrid set. For example, 25 × 4 at
                ' RicercaFotoPerc 100 gives 100, which becomes 50 here. The thumbnails were
                ' already requested at the larger height.
                If Me.CatalogoSelezionato.HasFoto Then
                    Me.gridRicerca_NEW.TableElement.RowHeight /= 2
                End If
                Me.gridRicerca_NEW.Height = Me.Height - Me.gridRicerca_NEW.Top
                AddHandler Me.gridRicerca_NEW.Click, AddressOf Me.gridRicerca_DoubleClick
        End Select

        AddHandler Me.gridRicerca_NEW.SortChanging, AddressOf gridRicerca_SortChanging
        ' Each width change saves all visible widths. ResizeForm detaches this handler while it
        ' shrinks columns.
        AddHandler Me.gridRicerca_NEW.ColumnWidthChanged, AddressOf gridRicerca_ColResize

        Me.gridRicerca_NEW.DataSource = Me.dvRicerca

        Dim objColl As List(Of GenericListClass)

        With Me.lblRecord
            .AutoSize = True
            .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
            .Text = Me.ConfigurazioniSoftware.DescrizioniInLingua(721)
        End With

        With Me.txtRecord
            .AutoSize = True
            ' Shows the row count of the view after its filters.
            .Text = Me.dvRicerca.Count.ToString
            .BackgroundStyle.Border = DevComponents.DotNetBar.eStyleBorderType.Solid

        End With
        ' The search-panel layouts put the record counter inside the panel, under the reset
        ' button. Other layouts put it on the control under the grid.
        Select Case Me.LayoutType
            Case Configurazioni.Enums.GestioneArchiviLayout.SearchPanel, Configurazioni.Enums.GestioneArchiviLayout.SearchPanelStorico
                Me.panelRicerca.Controls.Add(Me.lblRecord)
                Me.panelRicerca.Controls.Add(Me.txtRecord)
            Case Else
                Me.Controls.Add(Me.lblRecord)
                Me.Controls.Add(Me.txtRecord)
        End Select

        ' Picks the starting sort in priority order. LastSort is used if the table still has that
        ' column. Otherwise SearchSort is used, applied only when it names a column, though
        ' Ricerca_Sorting runs either way. Otherwise the first string or date column is used.
        ' LastSort is a bare field name, so a restored sort is ascending.
        If Me.CatalogoSelezionato.LastSort.Length > 0 AndAlso Me.dvRicerca.Table.Columns.Contains(Me.CatalogoSelezionato.LastSort) Then
            Me.dvRicerca.Sort = Me.CatalogoSelezionato.LastSort
            Me.Ricerca_Sorting()
        Else
            If Me.SearchSort.Length > 0 Then
                If Me.dvRicerca.Table.Columns.Contains(Me.SearchSort) Then
                    Me.dvRicerca.Sort = Me.SearchSort
                End If
                Me.Ricerca_Sorting()
            ElseIf Me.strGridSort.Length > 0 Then
                Me.dvRicerca.Sort = Me.strGridSort
                Me.Ricerca_Sorting()
            End If
        End If

        ' cmbSort lists collIntestazioni in insertion order. SelectedValue is set to
        ' dvRicerca.Sort, which matches an item only when the sort is a bare field name.
        objColl = New List(Of GenericListClass)
        For Each strKey As String In Me.collIntestazioni.Keys
            objString = New GenericListClass
            objString.Key = strKey
            objString.Descrizione = Me.collIntestazioni(strKey)
            objColl.Add(objString)
        Next

        With Me.cmbSort
            .ValueMember = "Key"
            .DisplayMember = "Descrizione"
            .DataSource = objColl
            .SelectedValue = Me.dvRicerca.Sort
        End With

        Select Case Me.LayoutType
            Case Configurazioni.Enums.GestioneArchiviLayout.CurrentRecord, Configurazioni.Enums.GestioneArchiviLayout.CurrentRecordMulti, Configurazioni.Enums.GestioneArchiviLayout.CurrentRecordStorico
                If Me.LayoutType = Configurazioni.Enums.GestioneArchiviLayout.CurrentRecordMulti OrElse Me.LayoutType = Configurazioni.Enums.GestioneArchiviLayout.CurrentRecordStorico Then
                    ' In the multi and history layouts the panel is stretched down to the grid's
                    ' top edge.
                    Me.panelRicerca.Height = Me.gridRicerca_NEW.Top - Me.panelRicerca.Top
                End If

                Me.lblRecord.Left = Me.gridRicerca_NEW.Left
                Me.txtRecord.Top = Me.gridRicerca_NEW.Top + Me.gridRicerca_NEW.Height + 5 * MyGlobalScreen_Height_FattoreMoltiplicativo

                'Bug 5692 - Per ovviare al problema che in alcune situazioni non mi calcola il TableElement.RowHeight e per cui la Griglia è sempre alta come il form.
                'Questo pregiudica la visibilità dei pulsanti OK, Annulla ed il conteggio record che viene posizionato fuori dal form, quando il form è poco alto
                If Me.LayoutType = Configurazioni.Enums.GestioneArchiviLayout.CurrentRecordMulti OrElse Me.LayoutType = Configurazioni.Enums.GestioneArchiviLayout.CurrentRecordStorico Then
                    ' For example, with Me.Height 600, a counter bottom of 648 plus 2 and
                    ' RowHeight 25, the excess is 50, so 2 rows are removed. The grid never drops
                    ' below 3 rows, and the counter is moved back under it.
                    Dim RowHeight As Integer = Math.Max(1, Me.gridRicerca_NEW.TableElement.RowHeight)
                    Dim ExcessHeight As Integer = (Me.txtRecord.Top + Me.txtRecord.Height + 2) - Me.Height
                    If ExcessHeight > 0 Then
                        Dim RowsToRemove As Integer = CInt(Math.Ceiling(ExcessHeight / RowHeight))
                        Me.gridRicerca_NEW.Height = Math.Max(RowHeight * 3, Me.gridRicerca_NEW.Height - (RowsToRemove * RowHeight))
                        Me.txtRecord.Top = Me.gridRicerca_NEW.Top + Me.gridRicerca_NEW.Height + (5 * MyGlobalScreen_Height_FattoreMoltiplicativo)
                    End If
                End If

            Case Configurazioni.Enums.GestioneArchiviLayout.SearchPanel, Configurazioni.Enums.GestioneArchiviLayout.SearchPanelStorico
                ' In the search-panel layouts the panel takes the grid's top and height and sits
                ' beside it.
                Me.panelRicerca.Top = Me.gridRicerca_NEW.Top
                Me.panelRicerca.Height = Me.gridRicerca_NEW.Height

                Me.lblRecord.Left = Me.lblRicerca.Left
                Me.txtRecord.Top = Me.btnFiltriAzzera.Top + Me.btnFiltriAzzera.Height + 5 * MyGlobalScreen_Height_FattoreMoltiplicativo
        End Select

        ' Centres the label vertically on the counter. For example, a counter 24 px high and a
        ' label 18 px high gives an offset of 3. The counter then starts 5 scaled pixels after the
        ' label.
        Me.lblRecord.Top = Me.txtRecord.Top + CInt((Me.txtRecord.Height - Me.lblRecord.Height) / 2)
        Me.txtRecord.Left = Me.lblRecord.Left + Me.lblRecord.Width + 5 * MyGlobalScreen_Width_FattoreMoltiplicativo

        ' From here ResizeForm may act, and the combo handlers respond because Visible becomes
        ' True.
        Me.OriginalWidth = Me.Width
        Me.Visible = True
        Me.gridRicerca_NEW.EndUpdate()


        ' Layout resumes without an immediate pass, then one explicit PerformLayout runs for the
        ' panel and the control.
        Me.panelRicerca.ResumeLayout(False)
        Me.panelRicerca.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    ''' <summary>
    ''' The help key configured in Constants.Key.Help opens the same help topic as the toolbar's
    ''' HELP command.
    ''' </summary>
    Private Sub Articolo_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        If e.KeyCode = Me.ConfigurazioniSoftware.Constants.Key.Help Then
            FunzioniToolbar("HELP")
        End If

    End Sub

    ''' <summary>
    ''' Returns at once and fills the thumbnails later on a thread-pool task, one row at a time, for
    ''' Foto and then Foto2. An exception in one row is caught, so the remaining rows still load. An
    ''' empty or missing view starts no task.
    ''' </summary>
    Private Sub StartBackgroundImagePreload(ByVal pathFileStd As String, ByVal pathFile As String, ByVal rowHeight As Integer)

        If Me.dvRicerca Is Nothing OrElse Me.dvRicerca.Count = 0 Then Return

        Task.Run(
            Sub()
                For Each row As DataRowView In Me.dvRicerca
                    Try
                        RefreshRowImage(row, "Foto", "Foto_Path", "Foto_Image", pathFileStd, pathFile, rowHeight)
                        RefreshRowImage(row, "Foto2", "Foto_Path2", "Foto_Image2", pathFileStd, pathFile, rowHeight)
                    Catch ex As Exception

                    End Try
                Next
            End Sub
        )

    End Sub

    ''' <summary>
    ''' Loads the cached thumbnail for one photo field into targetFieldName. It first creates the
    ''' cache file from the original photo if the cache file is missing. Rows whose source field is
    ''' null or empty are skipped, as is any call after the control is disposed.
    ''' </summary>
    Private Sub RefreshRowImage(ByVal rowRicerca As DataRowView, ByVal sourceFieldName As String, ByVal sourcePathFieldName As String, ByVal targetFieldName As String, ByVal pathFileStd As String, ByVal pathFile As String, ByVal rowHeight As Integer)

        If rowRicerca Is Nothing OrElse rowRicerca.Row Is Nothing OrElse rowRicerca(sourceFieldName) Is DBNull.Value OrElse rowRicerca(sourceFieldName).ToString.Length = 0 OrElse Me.IsDisposed Then Return

        Dim sFoto As String = rowRicerca(sourceFieldName).ToString()
        Dim sPathFoto As String = pathFileStd
        ' With a per-item path option and a non-empty path field, the original is looked for in
        ' the row's own folder. A trailing backslash is added and the folder is created first.
        ' Otherwise pathFileStd is used.
        If Me.ConfigurazioniSoftware.CurrentOptions.HasDifferentPathForEachItem AndAlso rowRicerca(sourcePathFieldName) IsNot Nothing AndAlso rowRicerca(sourcePathFieldName).ToString().Length > 0 Then
            sPathFoto = rowRicerca(sourcePathFieldName).ToString()
            If Not sPathFoto.EndsWith("\") Then sPathFoto &= "\"
            Me.FunzioniFiles.Directory.Create(sPathFoto)
        End If

        ' Apostrophes are dropped from the cached name only. For example, a photo "O'Neil.jpg" is
        ' read as "O'Neil.jpg" from the original folder but cached as "ONeil.jpg".
        Dim sPathFotoRicerca As String = pathFile + sFoto.Replace("'", "")

        ' Builds the cache file only when it is missing and the original exists. ImageClass is
        ' given rowHeight, and the result is saved only if an image was loaded.
        If Not Me.FunzioniFiles.File.TestaEsistenza(sPathFotoRicerca) AndAlso Me.FunzioniFiles.File.TestaEsistenza(sPathFoto & sFoto) Then
            Dim foto As New FunzioniComuni.ImageClass(sPathFoto & sFoto, rowHeight, Nothing)
            If foto.Image IsNot Nothing Then
                foto.SaveToFile(sPathFotoRicerca)
            End If
        End If

        If Me.FunzioniFiles.File.TestaEsistenza(sPathFotoRicerca) Then
            Dim imgInsert As Image = Nothing
            Dim foto As New FunzioniComuni.ImageClass(sPathFotoRicerca, 0, Nothing)
            imgInsert = foto.Image
            foto = Nothing

            If imgInsert IsNot Nothing Then
                ' From the background task InvokeRequired is true, so the write to the bound row
                ' is posted to the UI thread. There the target column is checked again at the
                ' moment of the write, and any failure is swallowed.
                If InvokeRequired Then
                    BeginInvoke(New MethodInvoker(
                        Sub()
                            Try
                                If rowRicerca.Row IsNot Nothing AndAlso rowRicerca.Row.Table.Columns.Contains(targetFieldName) Then
                                    rowRicerca(targetFieldName) = imgInsert
                                End If
                            Catch ex As Exception

                            End Try
                        End Sub
                    ))
                Else
                    If rowRicerca.Row IsNot Nothing AndAlso rowRicerca.Row.Table.Columns.Contains(targetFieldName) Then
                        rowRicerca(targetFieldName) = imgInsert
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the view from dtGestioneGlobale with the current filter dictionaries and keeps the
    ''' previous Sort string. It then rebinds the grid, refreshes the count and moves to ItemID. The
    ''' typed text search is not applied to the new view.
    ''' </summary>
    Public Sub RefreshDataSource(ByVal ItemID As Integer)
        Dim SortField As String = String.Empty
        If Me.dvRicerca IsNot Nothing Then
            SortField = Me.dvRicerca.Sort
        End If
        Me.dvRicerca = ConfigurazioniSoftware.GetFilters(CatalogoSelezionato.Codice, Me.GestioneArchivi.dtGestioneGlobale, collFiltri_Esatti, collFiltri_GridCombo, collFiltri_Parziali)
        Me.dvRicerca.Sort = SortField

        Me.gridRicerca_NEW.DataSource = dvRicerca

        Me.txtRecord.Text = Me.dvRicerca.Count.ToString.Trim

        Me.GoToRow(ItemID)

    End Sub

    Private Sub btnAnnulla_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        RaiseEvent ItemOpen(-1)

    End Sub

    ''' <summary>
    ''' Raises ItemOpen with the current row's Codice value. Nothing is raised when the grid has no
    ''' current row.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        If Me.gridRicerca_NEW.CurrentRow IsNot Nothing Then
            RaiseEvent ItemOpen(Me.gridRicerca_NEW.CurrentRow.Cells(Me.gridRicerca_colID_New.FieldName).Value)
        End If

    End Sub

    ''' <summary>
    ''' Shrinks each column to (100 − FormResizedPerc)% of the width stored in its Tag. For example,
    ''' Tag 200 at 25 gives 150. Because it works from Tag and not the current width, repeated calls
    ''' do not compound, and 0 restores the original widths. Columns without a Tag are left as they
    ''' are.
    ''' </summary>
    Public Sub ResizeForm(ByVal FormResizedPerc As Integer)

        If Me.OriginalWidth = 0 Then Return

        ' The shrunk widths are not the user's: they are not saved as the column widths.
        RemoveHandler Me.gridRicerca_NEW.ColumnWidthChanged, AddressOf gridRicerca_ColResize
        For Each col As GridViewDataColumn In Me.gridRicerca_NEW.Columns
            If col.Tag IsNot Nothing Then
                col.Width = CInt((DirectCast(col.Tag, Integer) * (100 - FormResizedPerc)) / 100)
            End If
        Next
        AddHandler Me.gridRicerca_NEW.ColumnWidthChanged, AddressOf gridRicerca_ColResize

    End Sub

    ''' <summary>
    ''' Builds the grid columns in order: the photo columns if any, the ID column, then one column
    ''' for each CatalogoStruttura field whose "C" &amp; Codice column exists in dvRicerca, typed by
    ''' the column's DataType. Saved widths are stored as a percentage of the monitor width. For
    ''' example, Valore 10 on a 1920 px monitor gives 192 px.
    ''' </summary>
    Private Sub DefinizioneGrid()

        Dim Dc As DataColumn
        Dim ShowTotal As Boolean = False
        Dim TotalSummary As New Telerik.WinControls.UI.GridViewSummaryRowItem


        If Me.CatalogoSelezionato.HasFoto Then
            Dim RicercaPathFoto As String = Me.ConfigurazioniSoftware.PercorsoFilesDB & Me.CatalogoSelezionato.Codice & "\Foto_Ricerca\"
            Me.FunzioniFiles.Directory.Create(RicercaPathFoto)
            ' Row height becomes four times the default, scaled by RicercaFotoPerc. For example,
            ' 25 becomes 100, and at 75% becomes 75. The image columns take the same width, so
            ' their cells are square.
            Me.gridRicerca_NEW.TableElement.RowHeight *= 4

            Me.gridRicerca_NEW.TableElement.RowHeight = Me.gridRicerca_NEW.TableElement.RowHeight * Me.CatalogoSelezionato.RicercaFotoPerc / 100

            With Me.gridRicerca_colImage_NEW
                .HeaderText = String.Empty
                .FieldName = "Foto_Image"
                .Width = Me.gridRicerca_NEW.TableElement.RowHeight
                Me.gridRicerca_NEW.Columns.Add(Me.gridRicerca_colImage_NEW)
            End With

            With Me.gridRicerca_colImage2_NEW
                .HeaderText = String.Empty
                .FieldName = "Foto_Image2"
                .Width = Me.gridRicerca_NEW.TableElement.RowHeight
                Me.gridRicerca_NEW.Columns.Add(Me.gridRicerca_colImage2_NEW)
            End With

            ' The photo name and path fields get hidden columns. OPZIONI skips any column whose
            ' FieldName starts with "foto" when it makes columns visible again, so these stay
            ' hidden.
            Dim gridRicerca_colFoto_NEW As New MyDataGridTextColumn_New
            Dim gridRicerca_colFoto2_NEW As New MyDataGridTextColumn_New

            With gridRicerca_colFoto_NEW
                .FieldName = "Foto"
                .IsVisible = False
                Me.gridRicerca_NEW.Columns.Add(gridRicerca_colFoto_NEW)
            End With

            With gridRicerca_colFoto2_NEW
                .FieldName = "Foto2"
                .IsVisible = False
                Me.gridRicerca_NEW.Columns.Add(gridRicerca_colFoto2_NEW)
            End With

            If Me.ConfigurazioniSoftware.CurrentOptions.HasDifferentPathForEachItem Then
                Dim gridRicerca_colFotoPath_NEW As New MyDataGridTextColumn_New
                Dim gridRicerca_colFotoPath2_NEW As New MyDataGridTextColumn_New

                With gridRicerca_colFotoPath_NEW
                    .FieldName = "Foto_Path"
                    .IsVisible = False
                    Me.gridRicerca_NEW.Columns.Add(gridRicerca_colFotoPath_NEW)
                End With

                With gridRicerca_colFotoPath2_NEW
                    .FieldName = "Foto_Path2"
                    .IsVisible = False
                    Me.gridRicerca_NEW.Columns.Add(gridRicerca_colFotoPath2_NEW)
                End With
            End If

            ' Originals are read from the catalog's Foto folder, and thumbnails are cached in
            ' Foto_Ricerca. This is the same folder that GridRicerca_ImageChange and the Excel
            ' export use.
            Dim pathFileStd As String = Me.ConfigurazioniSoftware.PercorsoFilesDB & Me.CatalogoSelezionato.Codice & "\Foto\"
            Dim pathFile As String = Me.ConfigurazioniSoftware.PercorsoFilesDB & Me.CatalogoSelezionato.Codice & "\Foto_Ricerca\"

            ' Starts loading with the row height as it stands now. Initialize may later halve the
            ' grid rows, but the cached files keep this size.
            Me.StartBackgroundImagePreload(pathFileStd, pathFile, Me.gridRicerca_NEW.TableElement.RowHeight)

        End If

        ' The ID column binds Codice and is 6% of the monitor width. It is hidden unless ShowID is
        ' set. Its Tag keeps the base width for ResizeForm, and its entry makes Codice the first
        ' sort choice.
        With Me.gridRicerca_colID_New
            .HeaderText = "ID"
            .FieldName = "Codice"
            .Width = MyUiScale.ActiveMonitor.Bounds.Width * 0.06
            .IsVisible = Me.CatalogoSelezionato.ShowID
            .Tag = .Width
            Me.collIntestazioni.Add(.FieldName, .HeaderText)
        End With
        Me.gridRicerca_NEW.Columns.Add(Me.gridRicerca_colID_New)

        Dim objArchivio As New CataloghiStruttura With {.ConfigurazioniSoftware = Me.ConfigurazioniSoftware}
        ' Reads the widths saved under "RicercaArticolo", the same key gridRicerca_ColResize
        ' writes. Each field below filters this view by its column name.
        Dim dtStruttura As DataTable = objArchivio.LoadSettings(Me.CatalogoSelezionato.Codice, "RicercaArticolo")
        Dim dvArchivio As New DataView(dtStruttura, String.Empty, "Colonna", DataViewRowState.CurrentRows)

        For Each objCampo As CampoClass In Me.CatalogoStruttura
            If Not Me.dvRicerca.Table.Columns.Contains("C" & objCampo.Codice) Then Continue For

            Dc = Me.dvRicerca.Table.Columns.Item("C" & objCampo.Codice)
            ' String fields get a column only when collTitoli has a title for them. Double, Date
            ' and Boolean columns always get one.
            If Dc.DataType Is GetType(String) Then
                If Me.collTitoli.ContainsKey(Dc.ToString) Then
                    Dim gridRicerca_colText_NEW As New MyDataGridTextColumn_New
                    With gridRicerca_colText_NEW
                        .FieldName = Dc.ToString
                        .HeaderText = Me.collTitoli(.FieldName)
                        ' Allineamento 1, 2 and 3 give left, centre and right. Any other value
                        ' keeps the column's default alignment.
                        Select Case objCampo.Allineamento
                            Case 1
                                .TextAlignment = ContentAlignment.MiddleLeft
                            Case 2
                                .TextAlignment = ContentAlignment.MiddleCenter
                            Case 3
                                .TextAlignment = ContentAlignment.MiddleRight
                            Case Else
                        End Select
                        .WrapText = True
                        .Multiline = True
                        Me.collIntestazioni.Add(.FieldName, .HeaderText)
                        ' The first string or date column added becomes the fallback sort.
                        If Me.strGridSort.Length = 0 Then
                            Me.strGridSort = .FieldName
                        End If

                        dvArchivio.RowFilter = "Colonna = '" & .FieldName & "'"
                        If dvArchivio.Count > 0 Then
                            ' Valore must hold a boxed Integer for the DirectCast. With no saved
                            ' entry a text column is 150 scaled pixels wide.
                            .Width = (MyUiScale.ActiveMonitor.Bounds.Width / 100) * DirectCast(dvArchivio.Item(0).Item("Valore"), Integer)
                        Else
                            .Width = 150 * MyGlobalScreen_Width_FattoreMoltiplicativo
                        End If
                        .Tag = .Width
                    End With
                    Me.gridRicerca_NEW.Columns.Add(gridRicerca_colText_NEW)
                End If
            ElseIf Dc.DataType Is GetType(Double) Then
                Dim gridRicerca_colDecimal_New As New MyDataGridNumericColumn_New
                With gridRicerca_colDecimal_New
                    .FieldName = Dc.ToString
                    .HeaderText = Me.collTitoli(.FieldName)
                    Select Case objCampo.Allineamento
                        Case 1
                            .TextAlignment = ContentAlignment.MiddleLeft
                        Case 2
                            .TextAlignment = ContentAlignment.MiddleCenter
                        Case 3
                            .TextAlignment = ContentAlignment.MiddleRight
                        Case Else
                    End Select
                    Me.collIntestazioni.Add(.FieldName, .HeaderText)

                    dvArchivio.RowFilter = "Colonna = '" & .FieldName & "'"
                    ' Numeric columns keep their default width and get no Tag when no width is
                    ' saved, so ResizeForm leaves them alone.
                    If dvArchivio.Count > 0 Then
                        .Width = (MyUiScale.ActiveMonitor.Bounds.Width / 100) * DirectCast(dvArchivio.Item(0).Item("Valore"), Integer)
                        .Tag = .Width
                    End If
                End With
                Me.gridRicerca_NEW.Columns.Add(gridRicerca_colDecimal_New)
                ' Flagged numeric fields each add a sum item to one shared summary row. That row
                ' is added at the bottom only if at least one field asked for it.
                If objCampo.DefinizioneCampo.ShowTotal Then
                    Dim summary As New GridViewSummaryItem(gridRicerca_colDecimal_New.FieldName, "Totale: {0}", GridAggregateFunction.Sum)
                    TotalSummary.Add(summary)
                    ShowTotal = True
                End If
            ElseIf Dc.DataType Is GetType(Date) Then
                Dim gridRicerca_colDate_NEW As New MyDataGridDateColumn_New

                With gridRicerca_colDate_NEW
                    .FieldName = Dc.ToString
                    .HeaderText = Me.collTitoli(.FieldName)
                    Select Case objCampo.Allineamento
                        Case 1
                            .TextAlignment = ContentAlignment.MiddleLeft
                        Case 2
                            .TextAlignment = ContentAlignment.MiddleCenter
                        Case 3
                            .TextAlignment = ContentAlignment.MiddleRight
                        Case Else
                    End Select
                    Me.collIntestazioni.Add(.FieldName, .HeaderText)
                    If Me.strGridSort.Length = 0 Then
                        Me.strGridSort = .FieldName
                    End If

                    dvArchivio.RowFilter = "Colonna = '" & .FieldName & "'"
                    If dvArchivio.Count > 0 Then
                        .Width = (MyUiScale.ActiveMonitor.Bounds.Width / 100) * DirectCast(dvArchivio.Item(0).Item("Valore"), Integer)
                    Else
                        .Width = 150 * MyGlobalScreen_Width_FattoreMoltiplicativo
                    End If
                    .Tag = .Width
                End With
                Me.gridRicerca_NEW.Columns.Add(gridRicerca_colDate_NEW)
            ElseIf Dc.DataType Is GetType(Boolean) Then
                Dim gridRicerca_colCheck_NEW As New MyDataGridCheckBoxColumn_New
                With gridRicerca_colCheck_NEW
                    .FieldName = Dc.ToString
                    .HeaderText = Me.collTitoli(.FieldName)
                    Select Case objCampo.Allineamento
                        Case 1
                            .TextAlignment = ContentAlignment.MiddleLeft
                        Case 2
                            .TextAlignment = ContentAlignment.MiddleCenter
                        Case 3
                            .TextAlignment = ContentAlignment.MiddleRight
                        Case Else
                    End Select
                    Me.collIntestazioni.Add(.FieldName, .HeaderText)
                    ' Checkbox columns are at least 50 px wide. Like numeric columns, they get a
                    ' Tag only when a width is saved.
                    .MinWidth = 50
                    dvArchivio.RowFilter = "Colonna = '" & .FieldName & "'"
                    If dvArchivio.Count > 0 Then
                        .Width = (MyUiScale.ActiveMonitor.Bounds.Width / 100) * DirectCast(dvArchivio.Item(0).Item("Valore"), Integer)
                        .Tag = .Width
                    End If
                End With
                Me.gridRicerca_NEW.Columns.Add(gridRicerca_colCheck_NEW)
            End If
        Next

        If ShowTotal Then
            Me.gridRicerca_NEW.SummaryRowsBottom.Add(TotalSummary)
        End If

        Me.Controls.Add(Me.gridRicerca_NEW)

    End Sub

    ''' <summary>
    ''' Scans the grid rows and makes each one whose Codice equals ItemID current, so the last match
    ''' wins. With no match the current row is unchanged.
    ''' </summary>
    Private Sub GoToRow(ByVal ItemID As Integer)

        For Each objRow As GridViewRowInfo In Me.gridRicerca_NEW.Rows

            If CInt(objRow.Cells("Codice").Value) = ItemID Then

                objRow.IsCurrent = True

            End If

        Next

    End Sub

    ''' <summary>
    ''' Syncs cmbSort with a header click and applies the view sort through Ricerca_Sorting. Changes
    ''' whose PropertyName is "direction" are ignored. If the clicked field is not in cmbSort,
    ''' SelectedValue ends up Nothing and the view's Sort is left as it was. The sort applied is the
    ''' bare field name, so it is ascending.
    ''' </summary>
    Private Sub gridRicerca_SortChanging(ByVal sender As Object, ByVal e As Telerik.WinControls.UI.GridViewCollectionChangingEventArgs)

        If Me.cmbSort.SelectedValue IsNot Nothing AndAlso e.PropertyName.ToLower <> "direction" Then
            Me.HasSortChange = False
            Me.cmbSort.SelectedValue = e.PropertyName
            If Me.cmbSort.SelectedValue IsNot Nothing Then
                Me.dvRicerca.Sort = Me.cmbSort.SelectedValue.ToString
                Me.Ricerca_Sorting()
            End If
            Me.HasSortChange = True
        End If

    End Sub

    ''' <summary>
    ''' Wired to Click or DoubleClick depending on the layout. A current row with a negative Index
    ''' raises nothing.
    ''' </summary>
    Private Sub gridRicerca_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)

        If Me.gridRicerca_NEW.CurrentRow IsNot Nothing AndAlso Me.gridRicerca_NEW.CurrentRow.Index >= 0 Then
            RaiseEvent ItemOpen(CInt(Me.gridRicerca_NEW.CurrentRow.Cells(Me.gridRicerca_colID_New.FieldName).Value))
        End If

    End Sub

    ''' <summary>
    ''' Copies the file into the temp folder under a new name, retrying until the name is unused.
    ''' For example, "pic.jpg" becomes PercorsoFilesTemp &amp; "pic_" &amp; eight random characters
    ''' &amp; ".jpg". The row image is then loaded from this copy and not from the cache file.
    ''' </summary>
    Private Function SaveTemporaryImage(ByVal CompleteFileName As String) As String

        Dim strPathImage As String
        Do
            strPathImage = String.Format("{0}{1}_{2}{3}", Me.ConfigurazioniSoftware.PercorsoFilesTemp, IO.Path.GetFileNameWithoutExtension(CompleteFileName), IO.Path.GetFileNameWithoutExtension(IO.Path.GetRandomFileName), IO.Path.GetExtension(CompleteFileName))
        Loop While Me.FunzioniFiles.File.TestaEsistenza(strPathImage)
        IO.File.Copy(CompleteFileName, strPathImage)
        Return strPathImage

    End Function

    ''' <summary>
    ''' Only refreshes the record counter from the view.
    ''' </summary>
    Public Sub ItemSave()

        Me.txtRecord.Text = Me.dvRicerca.Count.ToString.Trim

    End Sub

    ''' <summary>
    ''' Rebuilds the cached thumbnail of one item after its photo changes and puts the new image
    ''' into the matching row. ImageID 2 targets Foto2 and Foto_Image2, and any other value targets
    ''' Foto and Foto_Image. A table with no row where Codice = ItemID makes the index (0) throw.
    ''' </summary>
    Public Sub GridRicerca_ImageChange(ByVal ItemID As Integer, ByVal FileName As String, ByVal ImageID As Integer)

        Dim pathFile As String = String.Format("{0}{1}\Foto_Ricerca\", Me.ConfigurazioniSoftware.PercorsoFilesDB, Me.CatalogoSelezionato.Codice)
        Dim fileName_NPath As String = IO.Path.GetFileName(FileName)

        Me.FunzioniFiles.File.Delete(String.Format("{0}{1}", pathFile, fileName_NPath.Replace("'", "")))

        ' Right after the delete the cache file is normally gone, so the thumbnail is rebuilt
        ' whenever the new file exists. It uses the grid's current row height.
        If Not Me.FunzioniFiles.File.TestaEsistenza(pathFile & fileName_NPath.Replace("'", "")) AndAlso Me.FunzioniFiles.File.TestaEsistenza(FileName) Then
            Dim foto As New ImageClass(FileName, Me.gridRicerca_NEW.TableElement.RowHeight, Nothing)
            foto.SaveToFile(pathFile & fileName_NPath.Replace("'", ""))
        End If

        Dim dr As DataRow
        dr = Me.dvRicerca.Table.Select(String.Format("Codice = {0}", ItemID))(0)

        If Me.FunzioniFiles.File.TestaEsistenza(pathFile & fileName_NPath.Replace("'", "")) Then
            Dim SourceImageFilePath As String = Me.SaveTemporaryImage(pathFile & fileName_NPath.Replace("'", ""))
            Dim foto As New ImageClass(SourceImageFilePath, 0, Nothing)

            ' The row keeps the file name with its apostrophes. For example, "a'b.jpg" is stored
            ' in Foto while the image comes from the cached "ab.jpg".
            If ImageID = 2 Then
                dr.Item("Foto2") = fileName_NPath
                dr.Item("Foto_Image2") = foto.Image
            Else
                dr.Item("Foto") = fileName_NPath
                dr.Item("Foto_Image") = foto.Image
            End If
        End If

    End Sub

    ''' <summary>
    ''' Splits dvRicerca.Sort into field and direction. For example, "[C12] DESC" gives the field
    ''' C12 with DESC, and "C12" gives C12 with no direction. It does nothing without a bound grid,
    ''' with an empty sort, or with a sort on [Foto] or [Foto2], ignoring case.
    ''' </summary>
    Private Sub Ricerca_Sorting()

        If Me.gridRicerca_NEW.DataSource Is Nothing OrElse Me.dvRicerca.Sort.Length = 0 OrElse Me.dvRicerca.Sort.ToLower.StartsWith("[foto]") OrElse Me.dvRicerca.Sort.ToLower.StartsWith("[foto2]") Then Exit Sub

        Dim FieldForSorting As String
        Dim DirectionForSorting As String = String.Empty
        If Me.dvRicerca.Sort.Length > 5 AndAlso Me.FunzioniStringhe.Stringa_Destra(Me.dvRicerca.Sort, 5).ToUpper = " DESC" Then
            FieldForSorting = Me.dvRicerca.Sort.Substring(0, Me.dvRicerca.Sort.Length - 5)
            DirectionForSorting = "DESC"
        Else
            FieldForSorting = Me.dvRicerca.Sort
        End If
        If FieldForSorting.Substring(0, 1) = "[" Then
            FieldForSorting = FieldForSorting.Substring(1, FieldForSorting.Length - 2)
        End If

        ' On a new field or direction it removes the text search from the filter, makes the field
        ' the search column, clears the box, refreshes the count and saves the field as the
        ' catalog's LastSort. The saved field is bare, so the direction is not kept.
        If Me.LastSortingField <> FieldForSorting OrElse Me.LastSortingDirection <> DirectionForSorting Then
            Me.LastSortingField = FieldForSorting
            Me.LastSortingDirection = DirectionForSorting
            Me.dvRicerca.RowFilter = Me.AdvancedFiltersString
            Me.CampoRicerca = FieldForSorting
            Me.txtRecord.Text = Me.dvRicerca.Count.ToString.Trim
            Me.txtRicerca.Text = String.Empty
            Me.CatalogoSelezionato.LastSort = Me.CampoRicerca
            Dim objCataloghi As New Cataloghi With {.ConfigurazioniSoftware = Me.ConfigurazioniSoftware}
            objCataloghi.Save(Me.CatalogoSelezionato)
        End If

    End Sub

    ''' <summary>
    ''' Decides for each key whether its character may enter the box and builds the search text. For
    ''' example, on a string column with the text "AB", pressing C gives strRicerca "ABC" and
    ''' restarts the timer. Boolean, Integer, Double and Date search columns accept no typing and
    ''' start no search.
    ''' </summary>
    Private Sub txtRicerca_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)

        If e.KeyCode = Keys.Escape Then
            Me.bAccettaChar = False
        ElseIf e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Return Then
            Me.bAccettaChar = False
        ElseIf Me.CampoRicerca Is Nothing Then

        ElseIf Me.dvRicerca.Table.Columns(Me.CampoRicerca).DataType Is GetType(Boolean) OrElse Me.dvRicerca.Table.Columns(Me.CampoRicerca).DataType Is GetType(Integer) OrElse Me.dvRicerca.Table.Columns(Me.CampoRicerca).DataType Is GetType(Double) OrElse Me.dvRicerca.Table.Columns(Me.CampoRicerca).DataType Is GetType(Date) Then
            Me.bAccettaChar = False
            Me.bRicerca = False
        Else
            Me.bAccettaChar = True
            ' An empty search field name blocks typing and searching in the same way as a non-text
            ' column.
            If Me.CampoRicerca.ToUpper = String.Empty Then
                Me.bAccettaChar = False
                Me.bRicerca = False
            Else
                Select Case e.KeyCode
                    ' Backspace trims the last character itself and blocks the backspace character
                    ' in KeyPress, so one character is removed, not two. The caret is moved back
                    ' to the end.
                    Case Keys.Back
                        Me.bRicerca = True
                        Me.bAccettaChar = False
                        If Me.txtRicerca.Text.Length > 0 Then
                            Me.txtRicerca.Text = Me.txtRicerca.Text.Substring(0, Me.txtRicerca.Text.Length - 1)
                            Me.strRicerca = Me.txtRicerca.Text
                        End If
                        Me.txtRicerca.SelectionStart = Me.txtRicerca.Text.Length
                    Case Else
                        Me.bRicerca = True
                        Me.bAccettaChar = True
                        ' These key values are mapped to the character they put in the text,
                        ' because the key's enum name would not give that character. Shift puts
                        ' none.
                        If e.KeyValue = Keys.Oem4 Then
                            Me.strRicerca = Me.txtRicerca.Text & "'"
                        ElseIf e.KeyValue = Keys.Space Then
                            Me.strRicerca = Me.txtRicerca.Text & " "
                        ElseIf e.KeyValue = Keys.ShiftKey Then
                            Me.strRicerca = Me.txtRicerca.Text
                        ElseIf e.KeyValue = Keys.Oemplus Then
                            Me.strRicerca = Me.txtRicerca.Text & "+"
                        ElseIf e.KeyValue = Keys.OemMinus Then
                            Me.strRicerca = Me.txtRicerca.Text & "-"
                        ElseIf e.KeyValue = Keys.OemPeriod Then
                            Me.strRicerca = Me.txtRicerca.Text & "."
                        ElseIf e.KeyCode >= Keys.D0 AndAlso e.KeyCode <= Keys.D9 Then
                            ' Top-row and keypad digits add their numeric value. For example,
                            ' Keys.D7 and Keys.NumPad7 both add "7".
                            Me.strRicerca = Me.txtRicerca.Text & (e.KeyValue - Keys.D0).ToString.Trim
                        ElseIf e.KeyCode >= Keys.NumPad0 AndAlso e.KeyCode <= Keys.NumPad9 Then
                            Me.strRicerca = Me.txtRicerca.Text & (e.KeyValue - Keys.NumPad0).ToString.Trim
                        ElseIf e.KeyCode.ToString.Length = 1 Then
                            ' A letter key adds the letter of its Keys name, e.g. Keys.A gives A.
                            Me.strRicerca = Me.txtRicerca.Text & CChar(e.KeyCode.ToString)
                        Else
                            ' Arrows, Delete, Tab, Ctrl and function keys add no character.
                            Me.strRicerca = Me.txtRicerca.Text
                        End If
                End Select
            End If
        End If

        If Me.bRicerca Then
            Me.PendingSearchText = Me.strRicerca
            Me.SearchDebounceTimer.Stop()
            Me.SearchDebounceTimer.Start()
        End If

    End Sub

    ''' <summary>
    ''' The timer fires once per burst of keys. It stops itself and then filters on the text saved
    ''' at the last key.
    ''' </summary>
    Private Sub SearchDebounceTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)

        Me.SearchDebounceTimer.Stop()
        Me.strRicerca = Me.PendingSearchText
        Me.ApplySearchFilter()

    End Sub

    ''' <summary>
    ''' Builds the RowFilter from AdvancedFiltersString and the text, doubling apostrophes for the
    ''' filter syntax. For example, with "C3 = 'X'" and the text AB'C on C12, Inizio gives "C3 = 'X'
    ''' AND (C12 LIKE 'AB''C%')" and Contiene gives the same with '%AB''C%'. Other values leave the
    ''' filter as it is but still refresh the count.
    ''' </summary>
    Private Sub ApplySearchFilter()

        If Me.IsApplyingDebouncedSearch OrElse Me.dvRicerca Is Nothing Then Return

        Me.IsApplyingDebouncedSearch = True
        Try
            Select Case DirectCast(Me.cmbRicercaTipo.SelectedValue, RicercaTipoEnum)
                Case RicercaTipoEnum.Inizio
                    Dim InitialFilters As String = String.Empty
                    If Me.AdvancedFiltersString.Length > 0 Then
                        InitialFilters = String.Concat(Me.AdvancedFiltersString, " AND ")
                    End If
                    InitialFilters = String.Concat(InitialFilters, "(", CampoRicerca, " LIKE '", Me.strRicerca.Replace("'", "''"), "%')")
                    Me.dvRicerca.RowFilter = String.Empty
                    Me.dvRicerca.RowFilter = InitialFilters
                Case RicercaTipoEnum.Contiene
                    Dim ContainsFilters As String = String.Empty
                    If Me.AdvancedFiltersString.Length > 0 Then
                        ContainsFilters = String.Concat(Me.AdvancedFiltersString, " AND ")
                    End If
                    ContainsFilters = String.Concat(ContainsFilters, "(", CampoRicerca, " LIKE '%", Me.strRicerca.Replace("'", "''"), "%')")
                    Me.dvRicerca.RowFilter = String.Empty
                    Me.dvRicerca.RowFilter = ContainsFilters
            End Select
            Me.txtRecord.Text = Me.dvRicerca.Count.ToString.Trim
        Finally
            Me.IsApplyingDebouncedSearch = False
        End Try

    End Sub

    ''' <summary>
    ''' Blocks the character when KeyDown refused it. Restarting the timer here only moves the 300
    ''' ms deadline from this event.
    ''' </summary>
    Private Sub txtRicerca_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)

        If bAccettaChar = False Then
            e.Handled = True
        End If
        If Me.bRicerca Then
            Me.PendingSearchText = Me.strRicerca
            Me.SearchDebounceTimer.Stop()
            Me.SearchDebounceTimer.Start()
        End If

    End Sub

    ''' <summary>
    ''' Applies the chosen field as an ascending sort and returns focus to the search box. It is
    ''' skipped during header-click syncing, before Initialize shows the control, for an empty
    ''' value, and when the view has no rows.
    ''' </summary>
    Private Sub cmbSort_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If Me.HasSortChange AndAlso Me.Visible AndAlso Me.cmbSort.SelectedValue.ToString.Length <> 0 AndAlso Me.dvRicerca.Count <> 0 Then
            Me.dvRicerca.Sort = Me.cmbSort.SelectedValue.ToString
            Me.Ricerca_Sorting()
            Me.txtRicerca.Focus()
        End If

    End Sub

    ''' <summary>
    ''' Drops the text search and clears LastSortingField, so Ricerca_Sorting runs its reset again:
    ''' the box is cleared, the count refreshed and LastSort saved. It does nothing while the
    ''' control is hidden.
    ''' </summary>
    Private Sub cmbRicercaTipo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If Me.Visible = True Then
            Me.dvRicerca.RowFilter = Me.AdvancedFiltersString
            Me.LastSortingField = String.Empty
            Me.Ricerca_Sorting()
            Me.txtRicerca.Focus()
        End If

    End Sub

    ''' <summary>
    ''' The view is not rebuilt. Its RowFilter falls back to AdvancedFiltersString, which is now
    ''' empty, through the search-type handler, so every row of the current table shows again.
    ''' </summary>
    Private Sub btnFiltriAzzera_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Me.AdvancedFiltersString = String.Empty
        Me.txtRicerca.Text = String.Empty
        Me.collFiltri_Esatti.Clear()
        Me.collFiltri_GridCombo.Clear()
        Me.collFiltri_Parziali.Clear()
        ' With no field chosen in cmbSort, after a header click on a column it does not list, the
        ' view keeps its sort.
        If Me.cmbSort.SelectedValue IsNot Nothing Then Me.dvRicerca.Sort = Me.cmbSort.SelectedValue.ToString
        Me.cmbRicercaTipo_SelectedIndexChanged(Nothing, Nothing)
        Me.txtRecord.Text = Me.dvRicerca.Count.ToString.Trim()
    End Sub

    ''' <summary>
    ''' Saves the width of each visible column as a rounded percentage of the monitor width. For
    ''' example, 250 px on 1920 px is stored as 13, which DefinizioneGrid reads back as 249.6.
    ''' Hidden columns are not written.
    ''' </summary>
    Private Sub gridRicerca_ColResize(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnWidthChangedEventArgs)

        Dim dtColWidht As New DataTable
        With dtColWidht.Columns
            .Add("Colonna", GetType(String))
            .Add("Valore", GetType(Integer))
        End With

        For Each gridCol As GridViewDataColumn In Me.gridRicerca_NEW.Columns
            If gridCol.IsVisible Then
                Dim Dr As DataRow = dtColWidht.Rows.Add()
                Dr("Colonna") = gridCol.FieldName
                Dr("Valore") = Math.Round(gridCol.Width / MyUiScale.ActiveMonitor.Bounds.Width * 100, 0)
            End If
        Next

        Dim objArchivio As New CataloghiStruttura With {.ConfigurazioniSoftware = Me.ConfigurazioniSoftware}
        objArchivio.SaveSettings(Me.CatalogoSelezionato.Codice, "RicercaArticolo", dtColWidht)

    End Sub

    ''' <summary>
    ''' Runs a toolbar command by its code. The navigation commands move the current row and raise
    ''' ItemOpen. EXCEL, OPZIONI and FILTRA hide this control while their modal dialog is open.
    ''' </summary>
    Public Sub FunzioniToolbar(ByVal CodiceFunzione As String)

        Select Case CodiceFunzione

            Case "HELP"

                ' Only the user language "ITALIANO" opens the Italian help topic, and every other
                ' language gets the English one.
                If Me.ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                    Me.ConfigurazioniSoftware.Help_Avvia("Ricerca Articolo")
                Else
                    Me.ConfigurazioniSoftware.Help_Avvia("Item Search")
                End If

            Case "PRIMO"

                If Me.gridRicerca_NEW.Rows.Count = 0 Then
                    Exit Sub
                End If

                Me.gridRicerca_NEW.Rows(0).IsCurrent = True

                RaiseEvent ItemOpen(CInt(Me.gridRicerca_NEW.CurrentRow.Cells(Me.gridRicerca_colID_New.FieldName).Value))

            Case "PRECEDENTE"

                ' For example, with the current row at index 0 there is no previous row, so
                ' nothing happens.
                If Me.gridRicerca_NEW.Rows.Count = 0 OrElse Me.gridRicerca_NEW.CurrentRow.Index < 1 Then Exit Sub

                Me.gridRicerca_NEW.Rows(Me.gridRicerca_NEW.CurrentRow.Index - 1).IsCurrent = True

                RaiseEvent ItemOpen(CInt(Me.gridRicerca_NEW.CurrentRow.Cells(Me.gridRicerca_colID_New.FieldName).Value))

            Case "SUCCESSIVO"

                ' For example, with 10 rows and the current row at index 9, 10 <= 10 holds and
                ' nothing happens.
                If Me.gridRicerca_NEW.Rows.Count = 0 OrElse Me.gridRicerca_NEW.Rows.Count <= Me.gridRicerca_NEW.CurrentRow.Index + 1 Then
                    Exit Sub
                End If

                Me.gridRicerca_NEW.Rows(Me.gridRicerca_NEW.CurrentRow.Index + 1).IsCurrent = True

                RaiseEvent ItemOpen(CInt(Me.gridRicerca_NEW.CurrentRow.Cells(Me.gridRicerca_colID_New.FieldName).Value))

            Case "ULTIMO"

                If Me.gridRicerca_NEW.Rows.Count = 0 Then
                    Exit Sub
                End If

                Me.gridRicerca_NEW.Rows(Me.gridRicerca_NEW.Rows.Count - 1).IsCurrent = True

                RaiseEvent ItemOpen(CInt(Me.gridRicerca_NEW.CurrentRow.Cells(Me.gridRicerca_colID_New.FieldName).Value))

            Case "EXCEL"

                Me.Visible = False
                ' The export gets the grid and the thumbnail folder and starts at once. This
                ' control is shown again after the dialog closes.
                With New Excel.ExportGrid
                    .ConfigurazioniSoftware = Me.ConfigurazioniSoftware
                    .GridToExport_New = Me.gridRicerca_NEW
                    .ImagePathDefault = Me.ConfigurazioniSoftware.PercorsoFilesDB & Me.CatalogoSelezionato.Codice & "\Foto_Ricerca\"
                    .HasImmediateRun = True
                    .ShowDialog()
                End With
                Me.Visible = True

            Case "OPZIONI"

                Me.Visible = False
                Dim ObjRicerca As New CataloghiStruttura With {.ConfigurazioniSoftware = Me.ConfigurazioniSoftware}
                ' The old percentage is kept to rescale the rows afterwards. For example, a row
                ' height of 100 at 100% becomes 50 when the new value is 50.
                Dim RicercaFotoPerc As Integer = Me.CatalogoSelezionato.RicercaFotoPerc
                Dim objFrm As New ArticoloOpzioni
                objFrm.ConfigurazioniSoftware = Me.ConfigurazioniSoftware
                objFrm.CatalogoSelezionato = Me.CatalogoSelezionato
                objFrm.CatalogoStruttura = ObjRicerca.Load(Me.CatalogoSelezionato.Codice)
                objFrm.ShowDialog()
                If objFrm.bSeleziona Then
                    Me.CatalogoSelezionato = objFrm.CatalogoSelezionato
                    ' Reloads the catalog table so that dtArchivio below reflects the confirmed
                    ' options.
                    ObjRicerca.LoadTable(Me.CatalogoSelezionato.Codice, False)
                    If RicercaFotoPerc <> Me.CatalogoSelezionato.RicercaFotoPerc Then
                        Me.gridRicerca_NEW.TableElement.RowHeight = CInt((Me.gridRicerca_NEW.TableElement.RowHeight * Me.CatalogoSelezionato.RicercaFotoPerc) / RicercaFotoPerc)
                    End If
                    For Each gridCol As GridViewDataColumn In Me.gridRicerca_NEW.Columns
                        ' Each column except ID, images and photo fields is made visible again and
                        ' realigned. The field "C12" looks up "Codice = 12" in dtArchivio for its
                        ' Allineamento.
                        If gridCol IsNot Me.gridRicerca_colID_New AndAlso gridCol IsNot Me.gridRicerca_colImage_NEW AndAlso gridCol IsNot Me.gridRicerca_colImage2_NEW AndAlso Not gridCol.FieldName.ToLower.StartsWith("foto") Then
                            With gridCol
                                .IsVisible = True

                                If Not .FieldName.ToLower.StartsWith("foto") Then
                                    Select Case DirectCast(ObjRicerca.dtArchivio.Select(String.Format("Codice = {0}", gridCol.FieldName.Substring(1)))(0)("Allineamento"), Integer)
                                        Case 1
                                            .TextAlignment = ContentAlignment.MiddleLeft
                                        Case 2
                                            .TextAlignment = ContentAlignment.MiddleCenter
                                        Case 3
                                            .TextAlignment = ContentAlignment.MiddleRight
                                    End Select
                                End If

                            End With
                        End If
                        ' Then every column listed in RicercaCampiNotVisible is hidden by matching
                        ' "c" & ID against the lower-cased field name. This runs for all columns,
                        ' the ID column included.
                        For Each NotVisibleID As Integer In Me.CatalogoSelezionato.RicercaCampiNotVisible
                            If gridCol.FieldName.ToLower = "c" & NotVisibleID.ToString.Trim Then
                                gridCol.IsVisible = False
                            End If
                        Next
                    Next
                End If
                objFrm.Dispose()
                objFrm = Nothing
                Me.Visible = True

            Case "FILTRA"

                Me.Visible = False
                Dim Parametri As New Parametri
                Parametri.MascheraDaAprire = "RICERCA"
                Parametri.ConfigurazioniSoftware = Me.ConfigurazioniSoftware
                Parametri.collTitoli = Me.collTitoli
                Parametri.dtArticoli = Me.GestioneArchivi.dtGestioneGlobale
                Parametri.CatalogoSelezionato = Me.CatalogoSelezionato
                Parametri.CatalogoStruttura = Me.CatalogoStruttura
                Parametri.Collezione = Me.CatalogoSelezionato.Codice
                Parametri.SearchSort = Me.SearchSort
                Parametri.GestioneArchivi = Me.GestioneArchivi
                Parametri.frmChiamante = Me.frmChiamante
                Parametri.ShowDialog()
                If Parametri.bSeleziona Then
                    Me.SearchSort = Parametri.SearchSort
                    Me.gridRicerca_NEW.DataSource = Nothing

                    ' Reduces the dialog's sort to a bare field. For example, "[C5] DESC" and
                    ' "[C5] ASC" both become "C5", so the new view is sorted ascending.
                    Dim strSort As String = Parametri.SearchSort
                    If strSort.EndsWith("DESC") Then
                        strSort = strSort.Substring(0, strSort.Length - 5)
                    ElseIf strSort.EndsWith("ASC") Then
                        strSort = strSort.Substring(0, strSort.Length - 4)
                    End If
                    If strSort.Length > 3 Then
                        strSort = strSort.Substring(1, strSort.Length - 2)
                    End If
                    Me.collFiltri_Esatti = Parametri.collFiltri_Esatti
                    Me.collFiltri_Parziali = Parametri.collFiltri_Parziali
                    Me.collFiltri_GridCombo = Parametri.collFiltri_GridCombo
                    ' Builds the new view from the dialog's table and dictionaries. Its RowFilter
                    ' is kept as AdvancedFiltersString, so later text searches are ANDed onto it.
                    ' The grid is rebound only after the sort is set.
                    Me.dvRicerca = Me.ConfigurazioniSoftware.GetFilters(Me.CatalogoSelezionato.Codice, Parametri.dtArticoli, Me.collFiltri_Esatti, Me.collFiltri_GridCombo, Me.collFiltri_Parziali)
                    Me.AdvancedFiltersString = Me.dvRicerca.RowFilter
                    Me.dvRicerca.Sort = strSort
                    Me.gridRicerca_NEW.DataSource = Me.dvRicerca
                End If
                Parametri.Dispose()
                Parametri = Nothing
                ' The count is refreshed whether the dialog was confirmed or cancelled.
                Me.txtRecord.Text = Me.dvRicerca.Count.ToString.Trim()
                Me.Visible = True

        End Select

    End Sub


    ''' <summary>
    ''' Enter in the grid acts like btnOK, and only in CurrentRecord layout, which is the only
    ''' layout that wires this handler.
    ''' </summary>
    Private Sub gridRicerca_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)

        If Me.LayoutType = Configurazioni.Enums.GestioneArchiviLayout.CurrentRecord AndAlso e.KeyCode = Keys.Enter Then
            Me.btnOK_Click(Nothing, Nothing)
        End If

    End Sub

End Class
