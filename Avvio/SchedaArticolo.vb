Imports Configurazioni

''' <summary>
''' The item form: one input per field of the catalogue's structure, each with DataField "C" and
''' the field's code and Tag its order, laid out by ConfigurazioneStandardOggetti. Articolo's
''' ItemOpen fills it; Salva writes it back into the record's chunk and refreshes the search.
''' Parametri reads its controls as frmChiamante.
''' </summary>
Public Class SchedaArticolo
    Inherits MyPanel

    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
    Public Property GestioneArchivi As Archivi
    Public Property Catalogo As String
    Public Property Ricerca As Ricerca.Articolo
    ''' <summary>
    ''' Each field's title by DataField, as Articolo and Parametri read it; a detail table's grid by
    ''' its Tag, and its columns as "<table>@<column>", as Parametri and clsExport read them.
    ''' </summary>
    Public ReadOnly collTitoli As New Dictionary(Of String, String)
    ''' <summary>
    ''' The detail tables of the TABELLA fields, named T and the field's code on two digits, as
    ''' clsExport and GetFilters read their files Tabelle\<table>_C<record>.xml.
    ''' </summary>
    Public ReadOnly collTabelle As New Specialized.StringCollection
    ''' <summary>
    ''' Each detail table's grid, with the empty table that gives its columns and name.
    ''' </summary>
    Private ReadOnly Tabelle As New Dictionary(Of MyDataGrid, DataTable)
    ''' <summary>
    ''' The record shown, 0 when none.
    ''' </summary>
    Public Property Codice As Integer

    Private ReadOnly btnNuovo As New MyButton(1) With {.IndiceDescrizione = 30}
    Private ReadOnly btnSalva As New MyButton(1) With {.IndiceDescrizione = 31}

    Public Sub Definisci(Struttura As List(Of CampoClass))
        Dim ValoriCombo As Dictionary(Of Integer, List(Of String)) = GestioneArchivi.GenerateAllComboValues(Catalogo)
        Dim Riga As Integer = 0
        For Each Campo As CampoClass In Struttura.OrderBy(Function(c) c.Ordine)
            ' Late bound: every My* input has DataField, PosizioneRiga and PosizioneColonna.
            Dim Input As Object
            Select Case Campo.Tipo
                Case CampiStandard.Numero_Codice
                    Input = New MyNumericBox
                    Input.Definisci_Limiti(Campo.DefinizioneCampo.ValoreMax, 0, Campo.DefinizioneCampo.DecimaliMax)
                Case CampiStandard.Data_Codice
                    Input = New MyDateBox
                Case CampiStandard.Check_Codice
                    Input = New MyCheckBox
                Case CampiStandard.Combo_Codice, CampiStandard.ComboDropDown_Codice
                    Dim Combo As New MyComboBox(1)
                    If Campo.DefinizioneCampo.PossibiliValori IsNot Nothing Then
                        Combo.DataSource = Campo.DefinizioneCampo.PossibiliValori
                    ElseIf ValoriCombo.ContainsKey(Campo.Codice) Then
                        Combo.DataSource = ValoriCombo(Campo.Codice)
                    End If
                    Input = Combo
                Case CampiStandard.Tabella_Codice
                    Input = NuovaTabella(Campo)
                Case Else
                    Input = New MyTextBox(1)
                    Input.Definisci_MaxLenght(Campo.DefinizioneCampo.CaratteriMax)
            End Select
            Riga += 1
            If TypeOf Input IsNot MyDataGrid Then
                collTitoli("C" & Campo.Codice) = Campo.Descrizione
                Input.DataField = "C" & Campo.Codice
                Input.Tag = Campo.Ordine
            End If
            Input.PosizioneRiga = Riga
            Input.PosizioneColonna = 2
            Me.Controls.Add(New MyLabel(1) With {.Text = Campo.Descrizione, .PosizioneRiga = Riga, .PosizioneColonna = 1})
            Me.Controls.Add(Input)
        Next
        btnNuovo.PosizioneRiga = Riga + 1
        btnNuovo.PosizioneColonna = 1
        btnSalva.PosizioneRiga = Riga + 1
        btnSalva.PosizioneColonna = 2
        Me.Controls.AddRange(New Control() {btnNuovo, btnSalva})
        AddHandler btnNuovo.Click, AddressOf btnNuovo_Click
        AddHandler btnSalva.Click, AddressOf btnSalva_Click
        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me)
    End Sub

    ''' <summary>
    ''' A TABELLA field's grid: Tag and each column's Tag the field's code, a column per sub-field
    ''' with DataField "C" and the sub-field's code; a COMBO DROPDOWN sub-field lists its values.
    ''' </summary>
    Private Function NuovaTabella(Campo As CampoClass) As MyDataGrid
        Dim Griglia As New MyDataGrid With {.Tag = Campo.Codice, .MaxRow = 4}
        Dim Tabella As New DataTable("T" & Campo.Codice.ToString.PadLeft(2, "0"c))
        collTitoli(Campo.Codice.ToString) = Campo.Descrizione
        For Each Sottocampo As CampoClass In Campo.CampiTabella
            Dim Colonna As MyDataGridTextColumn
            Dim Tipo As Type = GetType(String)
            Select Case Sottocampo.Tipo
                Case CampiStandard.Numero_Codice
                    Dim Numero As New MyDataGridNumericColumn
                    Numero.Definisci_Limiti(Sottocampo.DefinizioneCampo.ValoreMax, 0, Sottocampo.DefinizioneCampo.DecimaliMax)
                    Colonna = Numero
                    Tipo = GetType(Double)
                Case CampiStandard.Data_Codice
                    Colonna = New MyDataGridTextColumn
                    Tipo = GetType(Date)
                Case CampiStandard.Check_Codice
                    Colonna = New MyDataGridCheckBoxColumn
                    Tipo = GetType(Boolean)
                Case Else
                    ' No MaxLength: the column is then as wide as its title, and the grid fits the form.
                    Colonna = New MyDataGridTextColumn
            End Select
            If Sottocampo.DefinizioneCampo.PossibiliValori IsNot Nothing Then
                Colonna.ValueItems.Presentation = C1.Win.C1TrueDBGrid.PresentationEnum.ComboBox
                For Each Valore As String In Sottocampo.DefinizioneCampo.PossibiliValori
                    Colonna.ValueItems.Values.Add(New C1.Win.C1TrueDBGrid.ValueItem With {.Value = Valore, .DisplayValue = Valore})
                Next
            End If
            Colonna.DataField = "C" & Sottocampo.Codice
            Colonna.Caption = Sottocampo.Descrizione
            Colonna.Tag = Campo.Codice
            Griglia.Columns.Add(Colonna)
            Tabella.Columns.Add(Colonna.DataField, Tipo)
            collTitoli(Tabella.TableName & "@" & Colonna.DataField) = Sottocampo.Descrizione
        Next
        ' A row is deleted through its button, after the grid's question (DeleteRow).
        Griglia.AllowDelete = True
        Griglia.Columns.Add(New MyDataGridDeleteRowColumn)
        collTabelle.Add(Tabella.TableName)
        Tabelle.Add(Griglia, Tabella)
        Return Griglia
    End Function

    Private Function FileTabella(Tabella As DataTable) As String
        Return ConfigurazioniSoftware.PercorsoFilesDB & Catalogo & "\Tabelle\" & Tabella.TableName & "_C" & Codice & ".xml"
    End Function

    ''' <summary>
    ''' Fills each detail table's grid with the rows of the record shown, none when it has no file.
    ''' </summary>
    Private Sub CaricaTabelle()
        For Each Tabella As KeyValuePair(Of MyDataGrid, DataTable) In Tabelle
            Dim Righe As DataTable = Tabella.Value.Clone
            If IO.File.Exists(FileTabella(Righe)) Then Righe.ReadXml(FileTabella(Righe))
            Tabella.Key.SetDataBinding(New DataView(Righe), String.Empty, True)
        Next
    End Sub

    ''' <summary>
    ''' Writes each detail table's rows to the record's file; a table left empty has none.
    ''' </summary>
    Private Sub SalvaTabelle()
        For Each Griglia As MyDataGrid In Tabelle.Keys
            Griglia.EditActive = False
            ' A value the column cannot take, told by the grid, is not written.
            If Griglia.EditActive Then Griglia.CancelEdit()
            Griglia.BindingContext(Griglia.DataSource).EndCurrentEdit()
            Dim Righe As DataTable = DirectCast(Griglia.DataSource, DataView).Table
            Righe.AcceptChanges()
            If Righe.Rows.Count = 0 Then
                IO.File.Delete(FileTabella(Righe))
            Else
                Righe.WriteXml(FileTabella(Righe), XmlWriteMode.WriteSchema)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Shows the record; -1 (Annulla in Articolo) leaves the form as it is.
    ''' </summary>
    Public Sub Apri(ItemID As Integer)
        Dim Riga As DataRow = GestioneArchivi.dtGestioneGlobale.Rows.Find(ItemID)
        If Riga Is Nothing Then Return
        Codice = ItemID
        ' RiempiForm leaves a control as it is when the record's field is empty.
        ConfigurazioniSoftware.AzzeraForm(Me)
        ConfigurazioniSoftware.RiempiForm(Me, Riga)
        CaricaTabelle()
    End Sub

    ''' <summary>
    ''' A new record takes the code after the archive's last.
    ''' </summary>
    Private Sub btnNuovo_Click(sender As Object, e As EventArgs)
        Codice = GestioneArchivi.GetLastCode(GestioneArchivi.dtGestioneGlobale) + 1
        ConfigurazioniSoftware.AzzeraForm(Me)
        CaricaTabelle()
    End Sub

    Public Sub Salva()
        If Codice = 0 Then Return
        Dim Indice As Integer = CInt(Math.Ceiling(Codice / ConfigurazioniSoftware.RecordMAX))
        If Not GestioneArchivi.Gestione_List.ContainsKey(Indice) Then GestioneArchivi.Gestione_List.Add(Indice, GestioneArchivi.Gestione_List(0).Clone)
        Dim Blocco As DataTable = GestioneArchivi.Gestione_List(Indice)
        Dim Riga As DataRow = Blocco.Rows.Find(Codice)
        Dim RigaGlobale As DataRow = GestioneArchivi.dtGestioneGlobale.Rows.Find(Codice)
        If Riga Is Nothing Then
            Riga = Blocco.NewRow
            Riga("Codice") = Codice
            RigaGlobale = GestioneArchivi.dtGestioneGlobale.NewRow
            RigaGlobale("Codice") = Codice
        End If
        If Not ConfigurazioniSoftware.SalvataggioDati(Me, Riga) Then Return
        ConfigurazioniSoftware.SalvataggioDati(Me, RigaGlobale)
        If Riga.RowState = DataRowState.Detached Then
            Blocco.Rows.Add(Riga)
            GestioneArchivi.dtGestioneGlobale.Rows.Add(RigaGlobale)
        End If
        GestioneArchivi.SaveTable(Catalogo, Blocco)
        SalvaTabelle()
        Ricerca.ItemSave()
        Ricerca.RefreshDataSource(Codice)
    End Sub

    Private Sub btnSalva_Click(sender As Object, e As EventArgs)
        Salva()
    End Sub

End Class
