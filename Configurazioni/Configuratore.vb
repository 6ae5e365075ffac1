' Reads and writes a catalog's field layout as XML: an archive table with one row per field slot
' (Codice, Ordine, Descrizione, Tipo, Allineamento) and a DataSet of per-field definition tables
' holding limits, flags and value lists. LoadTable fills both as instance state. Load calls it and
' turns the filled rows into CampoClass objects, and table-type fields carry their own sub-field
' lists. SaveCampi writes back whatever LoadTable read, plus any later edits to dtArchivio and the
' dictionary. GeneraCampiStandard seeds an empty definition table from the type classes at the
' end, and LoadSettings/SaveSettings keep a separate per-form column/value table.
Imports System.IO
Imports FunzioniComuni

Public Class CataloghiStruttura

#Region "Generale"
    ''' <summary>
    ''' Supplies the folders, the slot counts and the XML reader; every load and save dereferences
    ''' it, so it must be assigned before any of them is called.
    ''' </summary>
    Private _ConfigurazioniSoftware As ConfigurazioniSoftware
    Property ConfigurazioniSoftware As ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get
        Set(value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = value
        End Set
    End Property

#End Region

#Region "Struttura Campi"

    ''' <summary>
    ''' One row per field slot; its columns are created on the first LoadTable and kept across later
    ''' loads, only the rows being cleared.
    ''' </summary>
    Private _dtArchivio As New DataTable
    Property dtArchivio As DataTable
        Get
            Return _dtArchivio
        End Get
        Set(value As DataTable)
            _dtArchivio = value
        End Set
    End Property

    Private ReadOnly FunzioniFiles As New GestioneFiles
    ''' <summary>
    ''' Replaced by each LoadTable; SaveDefinizioneCampi refills it from the dictionary before
    ''' writing.
    ''' </summary>
    Private dsDefinizioniCampo As New DataSet
    ''' <summary>
    ''' Keyed by table name, e.g. "C4" for field 4 or "C4T2" for sub-field 2 of table field 4; after
    ''' LoadTable these are the same DataTable objects held in dsDefinizioniCampo, so edits through
    ''' either are seen by both.
    ''' </summary>
    Private _dtDefinizioniCampo As New Dictionary(Of String, DataTable)
    Property dtDefinizioniCampo As Dictionary(Of String, DataTable)
        Get
            Return _dtDefinizioniCampo
        End Get
        Set(value As Dictionary(Of String, DataTable))
            _dtDefinizioniCampo = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the archive rows and the definitions, then refills them from the catalog's files in
    ''' PercorsoFilesDB, or in PercorsoFilesModelli when IsModello is True; in every path dtArchivio
    ''' ends with a row for each Codice from 1 to nCampiMax.
    ''' </summary>
    Sub LoadTable(CodiceCatalogo As String, Optional IsModello As Boolean = False)
        dsDefinizioniCampo = New DataSet
        dtDefinizioniCampo.Clear()
        Dim Percorso As String = String.Empty
        Dim PercorsoDef As String = String.Empty
        If IsModello = False Then
            Percorso = Me.ConfigurazioniSoftware.PercorsoFilesDB & CodiceCatalogo & ".xml"
            PercorsoDef = Me.ConfigurazioniSoftware.PercorsoFilesDB & CodiceCatalogo & " DefinizioneCampi.xml"
            ' Fallback name: for CodiceCatalogo "Libri_Rari" the first try is "Libri_Rari
            ' DefinizioneCampi.xml" and, if that test fails, "Libri Rari DefinizioneCampi.xml";
            ' the archive file keeps the underscore.
            If FunzioniFiles.File.TestaEsistenza(PercorsoDef) = False Then PercorsoDef = Me.ConfigurazioniSoftware.PercorsoFilesDB & CodiceCatalogo.Replace("_", " ") & " DefinizioneCampi.xml"
            dtArchivio.TableName = "dtArchivio"
        Else
            Percorso = Me.ConfigurazioniSoftware.PercorsoFilesModelli & CodiceCatalogo & ".xml"
            PercorsoDef = Me.ConfigurazioniSoftware.PercorsoFilesModelli & CodiceCatalogo & " DefinizioneCampi.xml"
            dtArchivio.TableName = String.Empty
        End If
        ' Clearing only the rows keeps the columns, so the five columns are added just once and
        ' later loads reuse the same schema.
        dtArchivio.Rows.Clear()
        With dtArchivio.Columns
            If .Count = 0 Then
                .Add("Codice", GetType(Integer))
                .Add("Ordine", GetType(Integer))
                .Add("Descrizione", GetType(String))
                .Add("Tipo", GetType(String))
                .Add("Allineamento", GetType(Integer))
            End If
        End With
        dtArchivio.TableName = "dtArchivio"
        ' When the archive file fails the test no definition file is read either, so
        ' dtDefinizioniCampo stays empty and only blank slots are built.
        If FunzioniFiles.File.TestaEsistenza(Percorso) Then
            Dim SR As New IO.StreamReader(Percorso)
            Dim Testo As String = SR.ReadToEnd
            SR.Close()
            ' Brings the table name stored in the file in line with dtArchivio.TableName before
            ' reading; the file on disk is overwritten with the renamed text.
            If Testo.ToLower.Contains("table1") Then
                Testo = Testo.Replace("Table1", "dtArchivio")
                Dim SW As New System.IO.StreamWriter(Percorso, False)
                SW.Write(Testo)
                SW.Close()
            End If
            Me.ConfigurazioniSoftware.FastOpenXml(New List(Of DataTable) From {dtArchivio}, Percorso)
            For Each Riga As DataRow In dtArchivio.Rows
                ' Load reads Allineamento with DirectCast to Integer, which fails on DBNull, so
                ' empty values become 0 here.
                If Riga.Item("Allineamento") Is DBNull.Value Then Riga.Item("Allineamento") = 0
            Next
            ' Fills gaps in the stored slots: with nCampiMax at 5 and a file holding Codice 1 and
            ' 3, rows for 2, 4 and 5 are added with Ordine equal to Codice, and an existing row
            ' with Ordine 0 or null gets Ordine = Codice.
            For i As Integer = 1 To ConfigurazioniSoftware.nCampiMax
                Dim Vista As New DataView(dtArchivio, "Codice = " & i, String.Empty, Data.DataViewRowState.CurrentRows)
                If Vista.Count = 0 Then
                    Dim Riga As DataRow = dtArchivio.Rows.Add()
                    Riga("Codice") = i
                    Riga("Ordine") = i
                Else
                    If Vista(0)("Ordine") Is DBNull.Value OrElse CInt(Vista(0)("Ordine")) = 0 Then
                        Vista(0)("Ordine") = i
                    End If
                End If
            Next
            ' Each table in the definition file becomes a dictionary entry under its own name; a
            ' name already present is skipped rather than making Add raise.
            dsDefinizioniCampo.ReadXml(PercorsoDef)
            For Each DT As DataTable In dsDefinizioniCampo.Tables
                If dtDefinizioniCampo.ContainsKey(DT.TableName) = False Then
                    dtDefinizioniCampo.Add(DT.TableName, DT)
                End If
            Next
        Else
            ' With no archive file every slot gets only Codice and Ordine; Tipo and Descrizione
            ' stay null, so Load returns no fields for such a catalog.
            For i As Integer = 1 To ConfigurazioniSoftware.nCampiMax
                Dim Riga As DataRow = dtArchivio.Rows.Add()
                Riga("Codice") = i
                Riga("Ordine") = i
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns only fields with a non-blank Tipo and Descrizione, sorted by Ordine and then
    ''' Codice. The definitions are copied into a separate DataSet, apart from dtDefinizioniCampo.
    ''' </summary>
    Function Load(CodiceCatalogo As String) As List(Of CampoClass)

        LoadTable(CodiceCatalogo)

        Load = New List(Of CampoClass)
        ' The empty filter keeps every current row; sorting on Codice as well gives a fixed order
        ' when two slots share the same Ordine.
        Dim dv As New DataView(dtArchivio, String.Empty, "Ordine, Codice", DataViewRowState.CurrentRows)

        ' A copy of the definitions LoadTable read, from the name with spaces when needed; empty for
        ' a catalog without files.
        Dim ds As DataSet = dsDefinizioniCampo.Copy()

        For Each rg As DataRowView In dv

            ' Blank slots, such as those LoadTable adds to fill gaps, stop here and never reach
            ' the result.
            If rg("Tipo") IsNot DBNull.Value AndAlso rg("Tipo").ToString.Trim.Length > 0 AndAlso rg("Descrizione") IsNot DBNull.Value AndAlso rg("Descrizione").ToString.Trim.Length > 0 Then
                Dim NewCampo As New CampoClass
                NewCampo.Codice = rg("Codice")
                NewCampo.Descrizione = rg("Descrizione").ToString
                NewCampo.Tipo = rg("Tipo").ToString
                ' Safe only because LoadTable has turned null Allineamento into 0 for rows read
                ' from a file.
                NewCampo.Allineamento = DirectCast(rg("Allineamento"), Integer)
                ' LoadTable already fixes Ordine for Codice 1 to nCampiMax; rows with a Codice
                ' outside that range keep what the file held, so this fallback still applies to
                ' them.
                If rg("Ordine") Is DBNull.Value OrElse DirectCast(rg("Ordine"), Integer) = 0 Then
                    NewCampo.Ordine = NewCampo.Codice
                Else
                    NewCampo.Ordine = DirectCast(rg("Ordine"), Integer)
                End If
                ' A field with no "C" & Codice table keeps the DefinizioneCampoClass defaults:
                ' zero limits, False flags, empty WebCampo and a Nothing PossibiliValori.
                If ds.Tables.Contains("C" & NewCampo.Codice) Then
                    Dim DT As DataTable = ds.Tables("C" & NewCampo.Codice)
                    ' Single-value types read only the first row of their definition table; the
                    ' list types below read every row.
                    Select Case NewCampo.Tipo
                        Case CampiStandard.Testo_Codice
                            NewCampo.DefinizioneCampo.CaratteriMax = DT.Rows(0)("CaratteriMax")
                            NewCampo.DefinizioneCampo.RigheMax = DT.Rows(0)("RigheMax")
                            ' Optional columns: a definition table without the column leaves the
                            ' flag False, and WebCampo stays empty when the column is absent or
                            ' null.
                            If DT.Columns.Contains("NoDuplicati") AndAlso DirectCast(DT.Rows(0)("NoDuplicati"), Boolean) Then
                                NewCampo.DefinizioneCampo.HasNoDuplicati = True
                            End If
                            If DT.Columns.Contains("NoDigit") AndAlso DirectCast(DT.Rows(0)("NoDigit"), Boolean) Then
                                NewCampo.DefinizioneCampo.HasNoDigit = True
                            End If
                            If DT.Columns.Contains("WebCampo") AndAlso DT.Rows(0)("WebCampo") IsNot DBNull.Value Then
                                NewCampo.DefinizioneCampo.WebCampo = DT.Rows(0)("WebCampo").ToString
                            End If
                        Case CampiStandard.Numero_Codice
                            NewCampo.DefinizioneCampo.ValoreMax = DT.Rows(0)("ValoreMax")
                            NewCampo.DefinizioneCampo.DecimaliMax = DT.Rows(0)("DecimaliMax")
                            If DT.Columns.Contains("NoDuplicati") AndAlso DirectCast(DT.Rows(0)("NoDuplicati"), Boolean) Then
                                NewCampo.DefinizioneCampo.HasNoDuplicati = True
                            End If
                            If DT.Columns.Contains("NoDigit") AndAlso DirectCast(DT.Rows(0)("NoDigit"), Boolean) Then
                                NewCampo.DefinizioneCampo.HasNoDigit = True
                            End If
                            If DT.Columns.Contains("ShowTotal") AndAlso DirectCast(DT.Rows(0)("ShowTotal"), Boolean) Then
                                NewCampo.DefinizioneCampo.ShowTotal = True
                            End If
                            If DT.Columns.Contains("WebCampo") AndAlso DT.Rows(0)("WebCampo") IsNot DBNull.Value Then
                                NewCampo.DefinizioneCampo.WebCampo = DT.Rows(0)("WebCampo").ToString
                            End If
                        Case CampiStandard.Combo_Codice
                            NewCampo.DefinizioneCampo.CaratteriMax = DT.Rows(0)("CaratteriMax")
                            If DT.Columns.Contains("NoDuplicati") AndAlso DirectCast(DT.Rows(0)("NoDuplicati"), Boolean) Then
                                NewCampo.DefinizioneCampo.HasNoDuplicati = True
                            End If
                            If DT.Columns.Contains("NoDigit") AndAlso DirectCast(DT.Rows(0)("NoDigit"), Boolean) Then
                                NewCampo.DefinizioneCampo.HasNoDigit = True
                            End If
                            If DT.Columns.Contains("WebCampo") AndAlso DT.Rows(0)("WebCampo") IsNot DBNull.Value Then
                                NewCampo.DefinizioneCampo.WebCampo = DT.Rows(0)("WebCampo").ToString
                            End If
                        ' Values keep the row order of the definition table; null entries are
                        ' skipped rather than added as empty strings.
                        Case CampiStandard.ComboDropDown_Codice
                            Dim Lista As New List(Of String)
                            For Each DR As DataRow In DT.Rows
                                If DR.Item("Valore") IsNot DBNull.Value Then Lista.Add(DR.Item("Valore").ToString)
                            Next
                            NewCampo.DefinizioneCampo.PossibiliValori = Lista
                        ' Sub-fields pass the same non-blank Tipo/Descrizione filter as top-level
                        ' fields, so the numbered placeholder rows GeneraCampiStandard creates
                        ' produce nothing until they are filled in.
                        Case CampiStandard.Tabella_Codice
                            Dim Lista As New List(Of CampoClass)
                            For Each DR As DataRow In DT.Rows
                                If DR("Tipo") IsNot DBNull.Value AndAlso DR("Tipo").ToString.Trim.Length > 0 AndAlso DR("Descrizione") IsNot DBNull.Value AndAlso DR("Descrizione").ToString.Trim.Length > 0 Then
                                    Dim NewCampoTabella As New CampoClass
                                    NewCampoTabella.Codice = DR("Codice")
                                    NewCampoTabella.Descrizione = DR("Descrizione").ToString
                                    NewCampoTabella.Tipo = DR("Tipo").ToString
                                    ' A sub-field's Ordine is set only when its Ordina flag is
                                    ' True; otherwise it stays 0.
                                    If DR("Ordina") IsNot DBNull.Value AndAlso DirectCast(DR("Ordina"), Boolean) Then
                                        NewCampoTabella.Ordine = NewCampo.Codice
                                    End If
                                    ' Sub-field definitions are named after both codes: sub-field
                                    ' 2 of field 4 looks up "C4T2".
                                    Dim TableDefinizioneCampo As String = "C" & NewCampo.Codice & "T" & NewCampoTabella.Codice
                                    ' Unlike the top-level lookup, an existing but empty table is
                                    ' skipped here and the sub-field keeps its defaults.
                                    If ds.Tables.Contains(TableDefinizioneCampo) AndAlso ds.Tables(TableDefinizioneCampo).Rows.Count > 0 Then
                                        Dim dtDefinizioneCampo As DataTable = ds.Tables(TableDefinizioneCampo)
                                        ' Sub-fields get only the size limits and value lists; the
                                        ' optional flags and WebCampo are not read for them.
                                        Select Case NewCampoTabella.Tipo
                                            Case CampiStandard.Testo_Codice
                                                NewCampoTabella.DefinizioneCampo.CaratteriMax = dtDefinizioneCampo.Rows(0)("CaratteriMax")
                                            Case CampiStandard.Numero_Codice
                                                NewCampoTabella.DefinizioneCampo.ValoreMax = dtDefinizioneCampo.Rows(0)("ValoreMax")
                                                NewCampoTabella.DefinizioneCampo.DecimaliMax = dtDefinizioneCampo.Rows(0)("DecimaliMax")
                                            Case CampiStandard.Combo_Codice
                                                NewCampoTabella.DefinizioneCampo.CaratteriMax = dtDefinizioneCampo.Rows(0)("CaratteriMax")
                                            Case CampiStandard.ComboDropDown_Codice
                                                Dim ListaTabella As New List(Of String)
                                                For Each DRValore As DataRow In dtDefinizioneCampo.Rows
                                                    If DRValore.Item("Valore") IsNot DBNull.Value Then ListaTabella.Add(DRValore.Item("Valore").ToString)
                                                Next
                                                NewCampoTabella.DefinizioneCampo.PossibiliValori = ListaTabella
                                        End Select
                                    End If
                                    ' Sub-fields are added in the row order of the table
                                    ' definition, not sorted.
                                    Lista.Add(NewCampoTabella)
                                End If
                            Next
                            ' Replaces the empty list every CampoClass starts with.
                            NewCampo.CampiTabella = Lista
                    End Select
                End If

                Load.Add(NewCampo)
            End If
        Next

        If dv IsNot Nothing Then dv.Dispose()

        ' Only the copy is emptied and disposed; dsDefinizioniCampo and the dictionary keep their
        ' tables for a later save.
        ds.Tables.Clear()
        ds.Dispose()

    End Function
    ''' <summary>
    ''' Writes to PercorsoFilesDB whichever folder the last LoadTable read from. The schema is
    ''' included so column types come back on the next read, and the name uses Catalogo as given, so
    ''' LoadTable finds it on its first try for the same code.
    ''' </summary>
    Sub SaveCampi(Catalogo As String)
        dtArchivio.WriteXml(Me.ConfigurazioniSoftware.PercorsoFilesDB & Catalogo & ".xml", XmlWriteMode.WriteSchema)
        SaveDefinizioneCampi(Catalogo)
    End Sub
    ''' <summary>
    ''' Rebuilds the DataSet from the dictionary, so tables added to or removed from
    ''' dtDefinizioniCampo since loading are reflected; each table's name becomes its element name,
    ''' which is what Load later looks up.
    ''' </summary>
    Private Sub SaveDefinizioneCampi(Catalogo As String)
        ' Clearing first prevents tables dropped from the dictionary from being written again.
        dsDefinizioniCampo.Tables.Clear()
        For Each DT As DataTable In dtDefinizioniCampo.Values
            dsDefinizioniCampo.Tables.Add(DT)
        Next
        dsDefinizioniCampo.WriteXml(Me.ConfigurazioniSoftware.PercorsoFilesDB & Catalogo & " DefinizioneCampi.xml", XmlWriteMode.WriteSchema)
    End Sub

    ''' <summary>
    ''' The type instances expose each Tipo code and its default limits; GeneraCampiStandard selects
    ''' on their Codice strings.
    ''' </summary>
    Private ReadOnly _TipoTesto As New clsTesto
    ReadOnly Property TipoTesto As clsTesto
        Get
            Return _TipoTesto
        End Get
    End Property
    Private ReadOnly _TipoNumero As New clsNumero
    ReadOnly Property TipoNumero As clsNumero
        Get
            Return _TipoNumero
        End Get
    End Property
    Private ReadOnly _TipoData As New clsData
    ReadOnly Property TipoData As clsData
        Get
            Return _TipoData
        End Get
    End Property
    Private ReadOnly _TipoCombo As New clsCombo
    ReadOnly Property TipoCombo As clsCombo
        Get
            Return _TipoCombo
        End Get
    End Property
    Private ReadOnly _TipoComboDropDown As New clsComboDropDown
    ReadOnly Property TipoComboDropDown As clsComboDropDown
        Get
            Return _TipoComboDropDown
        End Get
    End Property
    Private ReadOnly _TipoCheck As New clsCheck
    ReadOnly Property TipoCheck As clsCheck
        Get
            Return _TipoCheck
        End Get
    End Property
    Private ReadOnly _TipoFile As New clsFile
    ReadOnly Property TipoFile As clsFile
        Get
            Return _TipoFile
        End Get
    End Property
    Private ReadOnly _TipoTabella As New clsTabella
    ReadOnly Property TipoTabella As clsTabella
        Get
            Return _TipoTabella
        End Get
    End Property
    Private ReadOnly _TipoLink As New clsLink
    ReadOnly Property TipoLink As clsLink
        Get
            Return _TipoLink
        End Get
    End Property
    Private ReadOnly _TipoLibriOpenLibrary As New clsLibriDaOpenLibrary
    ReadOnly Property TipoLibriOpenLibrary As clsLibriDaOpenLibrary
        Get
            Return _TipoLibriOpenLibrary
        End Get
    End Property

    ''' <summary>
    ''' Gives an empty definition table the columns and default single row for TipoCampo. A table
    ''' that already has columns is left untouched, so existing settings are never overwritten.
    ''' Types without a case here (DATA, CHECK, FILE, LINK, LIBRI-OPENLIBRARY) get no columns at
    ''' all.
    ''' </summary>
    Sub GeneraCampiStandard(Tabella As DataTable, TipoCampo As String)
        With Tabella
            If .Columns.Count = 0 Then
                Select Case TipoCampo
                    Case TipoTesto.Codice
                        .Columns.Add("CaratteriMax", GetType(Integer))
                        .Columns.Add("RigheMax", GetType(Integer))
                        .Columns.Add("NoDuplicati", GetType(Boolean))
                        Dim NuovaRiga As DataRow = .Rows.Add()
                        ' Defaults from clsTesto: CaratteriMax 250 and RigheMax 1; the Byte values
                        ' widen to the Integer columns.
                        NuovaRiga("CaratteriMax") = TipoTesto.DimensioneMax
                        NuovaRiga("RigheMax") = TipoTesto.RigheMax
                        NuovaRiga("NoDuplicati") = False
                    Case TipoNumero.Codice
                        .Columns.Add("ValoreMax", GetType(Integer))
                        .Columns.Add("DecimaliMax", GetType(Integer))
                        .Columns.Add("NoDuplicati", GetType(Boolean))
                        Dim NuovaRiga As DataRow = .Rows.Add()
                        ' The Long default 9999999 fits the Integer column, whose limit is
                        ' 2147483647.
                        NuovaRiga("ValoreMax") = TipoNumero.ValoreMax
                        NuovaRiga("DecimaliMax") = TipoNumero.DecimaliMax
                        NuovaRiga("NoDuplicati") = False
                    Case TipoCombo.Codice
                        .Columns.Add("CaratteriMax", GetType(Integer))
                        .Columns.Add("NoDuplicati", GetType(Boolean))
                        Dim NuovaRiga As DataRow = .Rows.Add()
                        NuovaRiga("CaratteriMax") = TipoCombo.DimensioneMax
                        NuovaRiga("NoDuplicati") = False
                    ' Columns only, no rows: Load builds an empty PossibiliValori list until
                    ' values are added.
                    Case TipoComboDropDown.Codice
                        .Columns.Add("Codice", GetType(Integer))
                        .Columns.Add("Valore", GetType(String))
                    Case TipoTabella.Codice
                        .Columns.Add("Codice", GetType(Integer))
                        .Columns.Add("Descrizione", GetType(String))
                        .Columns.Add("Tipo", GetType(String))
                        .Columns.Add("Ordina", GetType(Boolean))
                        ' One numbered placeholder per possible sub-field, from 1 to
                        ' nCampiTabellaMax; the other columns stay null until filled.
                        For i As Integer = 1 To ConfigurazioniSoftware.nCampiTabellaMax
                            Dim NuovaRiga As DataRow = .Rows.Add()
                            NuovaRiga("Codice") = i
                        Next
                End Select
            End If
        End With
    End Sub

    ''' <summary>
    ''' Returns a two-column table (Colonna text, Valore integer) from the file for this catalog and
    ''' form, e.g. "Libri Settings-Elenco.xml" for Catalogo "Libri" and Form "Elenco"; when the file
    ''' is missing the table is returned empty but with its columns.
    ''' </summary>
    Function LoadSettings(Catalogo As String, Form As String) As DataTable
        Dim Percorso As String = Me.ConfigurazioniSoftware.PercorsoFilesDB & Catalogo & " Settings-" & Form & ".xml"
        LoadSettings = New DataTable
        With LoadSettings.Columns
            .Add("Colonna", GetType(String))
            .Add("Valore", GetType(Integer))
        End With
        If FunzioniFiles.File.TestaEsistenza(Percorso) Then
            Me.ConfigurazioniSoftware.FastOpenXml(New List(Of DataTable) From {LoadSettings}, Percorso)
        End If
    End Function
    ''' <summary>
    ''' Writes to the same path LoadSettings reads, with schema so Valore comes back as Integer.
    ''' </summary>
    Sub SaveSettings(Catalogo As String, Form As String, dtSettings As DataTable)
        Dim Percorso As String = Me.ConfigurazioniSoftware.PercorsoFilesDB & Catalogo & " Settings-" & Form & ".xml"
        Dim DS As New DataSet
        With DS
            .Tables.Add(dtSettings)
            .WriteXml(Percorso, XmlWriteMode.WriteSchema)
            .Dispose()
        End With
    End Sub

#End Region

End Class

''' <summary>
''' One field as Load returns it; Ordine is already resolved, falling back to Codice when the stored
''' value is 0 or null.
''' </summary>
Public Class CampoClass
    Property Ordine As Integer
    Property Codice As Integer
    Property Descrizione As String = String.Empty
    Property Tipo As String = String.Empty
    ''' <summary>
    ''' Each field gets its own definition instance, so setting limits on one field never changes
    ''' another.
    ''' </summary>
    Property DefinizioneCampo As New DefinizioneCampoClass
    ''' <summary>
    ''' Starts as an empty list, so fields that are not tables can be iterated without a Nothing
    ''' check.
    ''' </summary>
    Property CampiTabella As List(Of CampoClass) = New List(Of CampoClass)
    Property Width As Integer
    Property Allineamento As Integer
End Class
Public Class DefinizioneCampoClass
    Property ValoreMax As Integer
    Property DecimaliMax As Integer
    Property CaratteriMax As Integer
    Property RigheMax As Integer
    Property HasNoDuplicati As Boolean
    Property ShowTotal As Boolean
    Property HasNoDigit As Boolean
    ''' <summary>
    ''' Has no default: it stays Nothing except for dropdown-combo fields filled by Load.
    ''' </summary>
    Property PossibiliValori As List(Of String)
    Property WebCampo As String = String.Empty
End Class

#Region "Tipi di Campo"
''' <summary>
''' Each type class holds the text stored in the Tipo column and, where present, default limits;
''' Byte limits cannot exceed 255.
''' </summary>
Public Class clsTesto
    Public ReadOnly Codice As String = "TESTO"
    Public ReadOnly DimensioneMax As Byte = 250
    Public ReadOnly RigheMax As Byte = 1
End Class
Public Class clsNumero
    Public ReadOnly Codice As String = "NUMERO"
    Public ReadOnly ValoreMax As Long = 9999999
    Public ReadOnly DecimaliMax As Byte = 3
End Class
Public Class clsData
    Public ReadOnly Codice As String = "DATA"
End Class
Public Class clsCombo
    Public ReadOnly Codice As String = "COMBO"
    Public ReadOnly DimensioneMax As Byte = 50
End Class
Public Class clsComboDropDown
    Public ReadOnly Codice As String = "COMBO DROPDOWN"
End Class
Public Class clsCheck
    Public ReadOnly Codice As String = "CHECK"
End Class
Public Class clsFile
    Public ReadOnly Codice As String = "FILE"
End Class
Public Class clsTabella
    Public ReadOnly Codice As String = "TABELLA"
End Class
Public Class clsLink
    Public ReadOnly Codice As String = "LINK"
End Class
Public Class clsLibriDaOpenLibrary
    Public ReadOnly Codice As String = "LIBRI-OPENLIBRARY"
End Class
#End Region
