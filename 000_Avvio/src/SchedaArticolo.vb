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
    ''' Each field's title by DataField, as Articolo and Parametri read it.
    ''' </summary>
    Public ReadOnly collTitoli As New Dictionary(Of String, String)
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
                    Input = New MyNumericBox With {.DecimalPlaces = Campo.DefinizioneCampo.DecimaliMax}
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
                    Continue For
                Case Else
                    Input = New MyTextBox(1)
                    Input.Definisci_MaxLenght(Campo.DefinizioneCampo.CaratteriMax)
            End Select
            Riga += 1
            collTitoli("C" & Campo.Codice) = Campo.Descrizione
            Input.DataField = "C" & Campo.Codice
            Input.Tag = Campo.Ordine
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
    ''' Shows the record; -1 (Annulla in Articolo) leaves the form as it is.
    ''' </summary>
    Public Sub Apri(ItemID As Integer)
        Dim Riga As DataRow = GestioneArchivi.dtGestioneGlobale.Rows.Find(ItemID)
        If Riga Is Nothing Then Return
        Codice = ItemID
        ConfigurazioniSoftware.RiempiForm(Me, Riga)
    End Sub

    ''' <summary>
    ''' A new record takes the code after the archive's last.
    ''' </summary>
    Private Sub btnNuovo_Click(sender As Object, e As EventArgs)
        Codice = GestioneArchivi.GetLastCode(GestioneArchivi.dtGestioneGlobale) + 1
        ConfigurazioniSoftware.AzzeraForm(Me)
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
        Ricerca.ItemSave()
        Ricerca.RefreshDataSource(Codice)
    End Sub

    Private Sub btnSalva_Click(sender As Object, e As EventArgs)
        Salva()
    End Sub

End Class
