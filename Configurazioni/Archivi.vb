Imports System.Globalization

''' <summary>
''' Record store of one catalogue. The records live in Dati\&lt;X&gt;\A##########.xml, DataSet
''' files with their schema, each holding RecordMAX codes: A0000000001.xml holds Codice 1 to 50,
''' A0000000002.xml holds 51 to 100, and so on. GeneraStrutturaTabella must run first (or is run
''' by GeneraArchivioCompleto), then GeneraArchivioCompleto fills Gestione_List and
''' dtGestioneGlobale.
''' </summary>
Public Class Archivi

#Region " Definizione Variabili "

    Private _ConfigurazioniSoftware As ConfigurazioniSoftware
    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get
        Set(value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = value
        End Set
    End Property

    Private ReadOnly _Gestione_List As New Dictionary(Of Integer, DataTable)
    ''' <summary>
    ''' The chunk tables, keyed by chunk index = Ceiling(Codice / RecordMAX), each with primary key
    ''' Codice and only the columns saved in the files. After GeneraArchivioCompleto key 0 always
    ''' holds an empty table with the structure, and every key from 1 to the last chunk (at least
    ''' 1) is present, empty when its file is missing.
    ''' </summary>
    Public ReadOnly Property Gestione_List As Dictionary(Of Integer, DataTable)
        Get
            Return _Gestione_List
        End Get
    End Property

    Private _dtGestioneGlobale As DataTable
    ''' <summary>
    ''' Every record of the archive in one table, sorted by Codice, with primary key Codice, plus
    ''' the columns Foto_Image and Foto_Image2 for the thumbnails. It is a copy: changes to it are
    ''' not written back to Gestione_List, nor the other way round.
    ''' </summary>
    Public ReadOnly Property dtGestioneGlobale As DataTable
        Get
            Return _dtGestioneGlobale
        End Get
    End Property

    Private _dtFoto As DataTable = NuovaTabellaFoto()
    ''' <summary>
    ''' The extra photos of the item last passed to FotoLoadTable, one row each, the file name in
    ''' the column Nome. Empty (never Nothing) before the first call or when the item has none.
    ''' </summary>
    Public ReadOnly Property dtFoto As DataTable
        Get
            Return _dtFoto
        End Get
    End Property

    ''' <summary>
    ''' Structure (empty table with the file columns) of the archive last generated.
    ''' </summary>
    Private dtStruttura As DataTable
    Private NomeArchivioStruttura As String = String.Empty
    ''' <summary>
    ''' Field code and Tipo of the structure's fields that have a column, by column name (C1...).
    ''' </summary>
    Private ReadOnly TipiCampi As New Dictionary(Of String, String)

    ''' <summary>
    ''' Chunk index of the tables created here, so that an empty chunk still knows its file.
    ''' Kept apart from the tables (not in ExtendedProperties), because callers write a chunk's
    ''' schema and build new tables from it.
    ''' </summary>
    Private ReadOnly IndiciTabelle As New Dictionary(Of DataTable, Integer)

    ''' <summary>
    ''' Columns that only dtGestioneGlobale has, and that are never written to the files.
    ''' </summary>
    Private ReadOnly ColonneDiServizio As String() = {"Foto_Image", "Foto_Image2", "IsGood"}

#End Region

#Region " Struttura "

    ''' <summary>
    ''' Builds the empty record table of the archive from its field definitions (Dati\&lt;X&gt;.xml):
    ''' Codice (Integer, primary key), then C&lt;n&gt; for each field with a Tipo, in code order, typed
    ''' by Tipo: NUMERO Double, DATA Date, CHECK Boolean, TABELLA none (its rows are in
    ''' Tabelle\T&lt;nn&gt;_C&lt;code&gt;.xml), any other type String. Then Foto, Foto2, Foto_Path,
    ''' Foto_Path2 (String). The result is also kept as the structure used by the other members.
    ''' </summary>
    Public Function GeneraStrutturaTabella(ByVal NomeArchivio As String) As DataTable
        Dim dtNew As New DataTable("Archivio")
        TipiCampi.Clear()

        With dtNew.Columns
            Dim colCodice As DataColumn = .Add(NameOf(ArchiviClass.Codice), GetType(Integer))
            colCodice.AllowDBNull = False

            Dim Struttura As New CataloghiStruttura With {.ConfigurazioniSoftware = Me.ConfigurazioniSoftware}
            ' LoadTable reads the field list before the definitions file; a missing definitions
            ' file only concerns limits, which the record table does not need.
            Try
                Struttura.LoadTable(NomeArchivio)
            Catch ex As IO.FileNotFoundException
            Catch ex As IO.DirectoryNotFoundException
            End Try

            ' Every slot with a Tipo gets its column, even without a Descrizione, so that data
            ' already in the files is not dropped on the next save.
            Dim dvCampi As New DataView(Struttura.dtArchivio, String.Empty, "Codice", DataViewRowState.CurrentRows)
            For Each rgCampo As DataRowView In dvCampi
                If rgCampo("Codice") Is DBNull.Value OrElse rgCampo("Tipo") Is DBNull.Value Then Continue For
                Dim Tipo As String = rgCampo("Tipo").ToString.Trim.ToUpper
                If Tipo.Length = 0 OrElse Tipo = CampiStandard.Tabella_Codice Then Continue For

                Dim NomeColonna As String = "C" & CInt(rgCampo("Codice")).ToString
                If .Contains(NomeColonna) Then Continue For

                Select Case Tipo
                    Case CampiStandard.Numero_Codice
                        .Add(NomeColonna, GetType(Double))
                    Case CampiStandard.Data_Codice
                        .Add(NomeColonna, GetType(Date))
                    Case CampiStandard.Check_Codice
                        .Add(NomeColonna, GetType(Boolean))
                    Case Else
                        ' TESTO, COMBO, COMBO DROPDOWN, FILE, LINK, LIBRI-OPENLIBRARY
                        .Add(NomeColonna, GetType(String))
                End Select
                TipiCampi.Add(NomeColonna, Tipo)
            Next

            .Add(NameOf(ArchiviClass.Foto), GetType(String))
            .Add(NameOf(ArchiviClass.Foto2), GetType(String))
            ' Per-item photo folders (option "PATH DEFINITO PER OGNI ARTICOLO"): stored data, so
            ' they are saved with the record.
            .Add("Foto_Path", GetType(String))
            .Add("Foto_Path2", GetType(String))

            dtNew.PrimaryKey = New DataColumn() {colCodice}
        End With

        dtStruttura = dtNew
        NomeArchivioStruttura = NomeArchivio

        Return dtNew.Clone
    End Function

    ''' <summary>
    ''' Empty chunk table with the structure, registered with its chunk index.
    ''' </summary>
    Private Function NuovaTabellaIndice(ByVal Indice As Integer) As DataTable
        Dim dtNew As DataTable = dtStruttura.Clone
        IndiciTabelle(dtNew) = Indice
        Return dtNew
    End Function

    ''' <summary>
    ''' Folder of the archive's records, ending with "\". Like Cataloghi.GetPath, spaces become
    ''' underscores; the folder with spaces is used only while the other does not exist.
    ''' </summary>
    Private Function PercorsoArchivio(ByVal NomeArchivio As String) As String
        Dim Percorso As String = Me.ConfigurazioniSoftware.PercorsoFilesDB & NomeArchivio.Replace(" ", "_") & "\"
        If NomeArchivio.Contains(" ") AndAlso Not IO.Directory.Exists(Percorso) AndAlso IO.Directory.Exists(Me.ConfigurazioniSoftware.PercorsoFilesDB & NomeArchivio) Then
            Percorso = Me.ConfigurazioniSoftware.PercorsoFilesDB & NomeArchivio & "\"
        End If
        Return Percorso
    End Function

    ''' <summary>
    ''' File name of a chunk: index 1 gives "A0000000001.xml".
    ''' </summary>
    Private Function NomeFileTabella(ByVal Indice As Integer) As String
        Return "A" & Indice.ToString(CultureInfo.InvariantCulture).PadLeft(10, "0"c) & ".xml"
    End Function

    ''' <summary>
    ''' Name and extension of a path, whichever separator it uses (Mono returns paths that mix
    ''' "\" and "/").
    ''' </summary>
    Private Function NomeFile(ByVal Percorso As String) As String
        Dim Posizione As Integer = Math.Max(Percorso.LastIndexOf("\"c), Percorso.LastIndexOf("/"c))
        Return Percorso.Substring(Posizione + 1)
    End Function

#End Region

#Region " Lettura "

    ''' <summary>
    ''' Reads every A##########.xml of the archive into Gestione_List, each row into the chunk of
    ''' its Codice (a code found twice keeps its first copy, files read in number order), and
    ''' builds dtGestioneGlobale from them. Values are converted to the structure's column types;
    ''' columns not in the structure are left out. A file that cannot be read throws, so that a
    ''' later save cannot overwrite records that were not loaded.
    ''' </summary>
    Public Sub GeneraArchivioCompleto(ByVal NomeArchivio As String)
        If dtStruttura Is Nothing OrElse NomeArchivioStruttura <> NomeArchivio Then
            GeneraStrutturaTabella(NomeArchivio)
        End If

        Gestione_List.Clear()
        IndiciTabelle.Clear()
        Gestione_List.Add(0, NuovaTabellaIndice(0))

        Dim Percorso As String = PercorsoArchivio(NomeArchivio)
        Dim FilesTabelle As New SortedDictionary(Of Long, String)
        If IO.Directory.Exists(Percorso) Then
            For Each StrFile As String In IO.Directory.GetFiles(Percorso)
                Dim Nome As String = NomeFile(StrFile)
                Dim Numero As Long
                If Nome.Length > 5 AndAlso Nome.StartsWith("A", StringComparison.OrdinalIgnoreCase) AndAlso Nome.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then
                    Dim Cifre As String = Nome.Substring(1, Nome.Length - 5)
                    If Cifre.All(Function(c) Char.IsDigit(c)) AndAlso Long.TryParse(Cifre, Numero) AndAlso Not FilesTabelle.ContainsKey(Numero) Then
                        FilesTabelle.Add(Numero, StrFile)
                    End If
                End If
            Next
        End If

        For Each StrFile As String In FilesTabelle.Values
            Dim ds As New DataSet
            Try
                Using fs As New IO.FileStream(StrFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    ds.ReadXml(fs, XmlReadMode.Auto)
                End Using
            Catch ex As Exception
                Throw New IO.InvalidDataException(StrFile & ": " & ex.Message, ex)
            End Try

            For Each dtFile As DataTable In ds.Tables
                If Not dtFile.Columns.Contains(NameOf(ArchiviClass.Codice)) Then Continue For
                For Each rgFile As DataRow In dtFile.Rows
                    Dim Codice As Object = ConvertiValore(rgFile(NameOf(ArchiviClass.Codice)), GetType(Integer))
                    If Codice Is DBNull.Value Then Continue For

                    Dim Indice As Integer = IndiceCodice(CInt(Codice))
                    If Not Gestione_List.ContainsKey(Indice) Then
                        Gestione_List.Add(Indice, NuovaTabellaIndice(Indice))
                    End If
                    Dim dtChunk As DataTable = Gestione_List(Indice)
                    If dtChunk.Rows.Find(Codice) IsNot Nothing Then Continue For

                    Dim rgNew As DataRow = dtChunk.NewRow
                    For Each Colonna As DataColumn In dtChunk.Columns
                        If dtFile.Columns.Contains(Colonna.ColumnName) Then
                            rgNew(Colonna) = ConvertiValore(rgFile(Colonna.ColumnName), Colonna.DataType)
                        End If
                    Next
                    dtChunk.Rows.Add(rgNew)
                Next
            Next
            ds.Dispose()
        Next

        ' Keys from 1 to the last chunk are all present, so the last one is Gestione_List.Count - 1.
        Dim IndiceMax As Integer = Math.Max(1, Gestione_List.Keys.Max)
        For Indice As Integer = 1 To IndiceMax
            If Not Gestione_List.ContainsKey(Indice) Then
                Gestione_List.Add(Indice, NuovaTabellaIndice(Indice))
            End If
        Next
        For Each dtChunk As DataTable In Gestione_List.Values
            dtChunk.AcceptChanges()
        Next

        ' Full archive: structure, the thumbnail columns, all rows in Codice order.
        Dim dtGlobale As DataTable = dtStruttura.Clone
        dtGlobale.TableName = "dtGestioneGlobale"
        dtGlobale.Columns.Add("Foto_Image", GetType(Image))
        dtGlobale.Columns.Add("Foto_Image2", GetType(Image))
        dtGlobale.BeginLoadData()
        For Each Indice As Integer In Gestione_List.Keys.OrderBy(Function(k) k)
            For Each rgChunk As DataRowView In New DataView(Gestione_List(Indice), String.Empty, NameOf(ArchiviClass.Codice), DataViewRowState.CurrentRows)
                dtGlobale.ImportRow(rgChunk.Row)
            Next
        Next
        dtGlobale.EndLoadData()
        dtGlobale.AcceptChanges()
        _dtGestioneGlobale = dtGlobale
    End Sub

    ''' <summary>
    ''' Chunk index of a code: Ceiling(Codice / RecordMAX), so with 50 codes 1 and 50 give 1, 51
    ''' gives 2.
    ''' </summary>
    Private Function IndiceCodice(ByVal Codice As Integer) As Integer
        Return CInt(Math.Ceiling(Codice / Me.ConfigurazioniSoftware.RecordMAX))
    End Function

    ''' <summary>
    ''' Converts a value read from a file to a column type. Numbers accept "." or "," as decimal
    ''' separator, dates the XML form or the current culture's. A value that does not convert
    ''' becomes DBNull.
    ''' </summary>
    Private Function ConvertiValore(ByVal Valore As Object, ByVal Tipo As Type) As Object
        If Valore Is Nothing OrElse Valore Is DBNull.Value Then Return DBNull.Value
        If Tipo.IsInstanceOfType(Valore) Then Return Valore

        If Tipo Is GetType(String) Then
            If TypeOf Valore Is Date Then Return CDate(Valore).ToString(CultureInfo.CurrentCulture)
            Return Convert.ToString(Valore, CultureInfo.InvariantCulture)
        End If

        Dim Testo As String = Convert.ToString(Valore, CultureInfo.InvariantCulture).Trim
        If Testo.Length = 0 Then Return DBNull.Value

        Try
            If Tipo Is GetType(Double) OrElse Tipo Is GetType(Integer) Then
                Dim Numero As Double
                If TypeOf Valore Is IConvertible AndAlso Not TypeOf Valore Is String AndAlso Not TypeOf Valore Is Boolean AndAlso Not TypeOf Valore Is Date Then
                    Numero = Convert.ToDouble(Valore, CultureInfo.InvariantCulture)
                ElseIf Testo.Contains(",") AndAlso Not Testo.Contains(".") Then
                    If Not Double.TryParse(Testo.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, Numero) Then Return DBNull.Value
                ElseIf Not Double.TryParse(Testo, NumberStyles.Float, CultureInfo.InvariantCulture, Numero) AndAlso
                       Not Double.TryParse(Testo, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, Numero) Then
                    Return DBNull.Value
                End If
                If Tipo Is GetType(Integer) Then
                    If Numero <> Math.Truncate(Numero) OrElse Numero > Integer.MaxValue OrElse Numero < Integer.MinValue Then Return DBNull.Value
                    Return CInt(Numero)
                End If
                Return Numero

            ElseIf Tipo Is GetType(Date) Then
                Dim Data As Date
                If Date.TryParse(Testo, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, Data) OrElse
                   Date.TryParse(Testo, CultureInfo.CurrentCulture, DateTimeStyles.None, Data) Then
                    Return Data
                End If
                Return DBNull.Value

            ElseIf Tipo Is GetType(Boolean) Then
                Dim Flag As Boolean
                If Boolean.TryParse(Testo, Flag) Then Return Flag
                Dim Numero As Double
                If Double.TryParse(Testo, NumberStyles.Float, CultureInfo.InvariantCulture, Numero) Then Return Numero <> 0
                Return DBNull.Value

            Else
                Return Convert.ChangeType(Valore, Tipo, CultureInfo.InvariantCulture)
            End If
        Catch ex As Exception
            Return DBNull.Value
        End Try
    End Function

#End Region

#Region " Scrittura "

    ''' <summary>
    ''' Writes a chunk table to its A##########.xml (DataSet XML with schema), rows in Codice
    ''' order, without the columns that only dtGestioneGlobale has (Foto_Image, Foto_Image2,
    ''' IsGood). The chunk is the one of its codes, or the one it was created for when it has no
    ''' rows; an empty chunk deletes its file. A table without rows and without a known chunk
    ''' (key 0, or a table built by the caller) writes nothing. The folder is created if needed.
    ''' </summary>
    Public Sub SaveTable(ByVal NomeArchivio As String, ByVal dt As DataTable)
        If dt Is Nothing Then Exit Sub
        Call New Backup With {.ConfigurazioniSoftware = ConfigurazioniSoftware}.SaveLastModify(NomeArchivio)

        Dim Indice As Integer = GetIndiceTabella(dt)
        Dim Percorso As String = PercorsoArchivio(NomeArchivio)
        Dim NomeFileCompleto As String = Percorso & NomeFileTabella(Indice)

        Dim dvRighe As New DataView(dt, String.Empty, NameOf(ArchiviClass.Codice), DataViewRowState.CurrentRows)
        If dvRighe.Count = 0 Then
            If Indice > 0 AndAlso IO.File.Exists(NomeFileCompleto) Then
                IO.File.Delete(NomeFileCompleto)
            End If
            Exit Sub
        End If

        Dim dtFile As DataTable = dvRighe.ToTable("Archivio")
        For Each NomeColonna As String In ColonneDiServizio
            If dtFile.Columns.Contains(NomeColonna) Then dtFile.Columns.Remove(NomeColonna)
        Next
        ' Columns of types that XML cannot hold (images, objects) are left out too.
        For Each Colonna As DataColumn In dtFile.Columns.Cast(Of DataColumn).ToList
            If Colonna.DataType Is GetType(Object) OrElse GetType(Image).IsAssignableFrom(Colonna.DataType) Then
                dtFile.Columns.Remove(Colonna)
            End If
        Next

        IO.Directory.CreateDirectory(Percorso)

        ' Written beside the file first, then moved over it, so a failed write leaves the old
        ' file whole. The temporary name does not start with "A", which marks the chunk files.
        Dim NomeFileTemp As String = Percorso & "~" & NomeFileTabella(Indice) & ".tmp"
        Using ds As New DataSet("NewDataSet")
            ds.Tables.Add(dtFile)
            Using fs As New IO.FileStream(NomeFileTemp, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
                ds.WriteXml(fs, XmlWriteMode.WriteSchema)
            End Using
            ds.Tables.Clear()
        End Using
        dtFile.Dispose()

        If IO.File.Exists(NomeFileCompleto) Then IO.File.Delete(NomeFileCompleto)
        IO.File.Move(NomeFileTemp, NomeFileCompleto)
    End Sub

    ''' <summary>
    ''' Removes, from every chunk of Gestione_List and from dtGestioneGlobale, the records whose
    ''' columns all equal the given values (column name, value as text; a blank value matches a
    ''' blank or null field), then saves the chunks that changed. Nothing is removed when no key
    ''' is given, when every value is blank, or when a key column does not exist. Returns how many
    ''' records were removed from the chunks.
    ''' </summary>
    Public Function DeleteRows(ByVal NomeArchivio As String, ByVal Chiavi As Dictionary(Of String, String)) As Integer
        Dim Eliminati As Integer = 0
        If Chiavi Is Nothing OrElse Chiavi.Count = 0 Then Return 0
        If Chiavi.Values.All(Function(v) v Is Nothing OrElse v.Trim.Length = 0) Then Return 0

        For Each dtChunk As DataTable In Gestione_List.Values.ToList
            Dim Righe As List(Of DataRow) = RigheCorrispondenti(dtChunk, Chiavi)
            If Righe.Count = 0 Then Continue For
            For Each Riga As DataRow In Righe
                dtChunk.Rows.Remove(Riga)
            Next
            Eliminati += Righe.Count
            SaveTable(NomeArchivio, dtChunk)
        Next

        If dtGestioneGlobale IsNot Nothing Then
            For Each Riga As DataRow In RigheCorrispondenti(dtGestioneGlobale, Chiavi)
                dtGestioneGlobale.Rows.Remove(Riga)
            Next
        End If

        Return Eliminati
    End Function

    ''' <summary>
    ''' Current rows of dt whose columns match every key (compared as text, null as blank).
    ''' </summary>
    Private Function RigheCorrispondenti(ByVal dt As DataTable, ByVal Chiavi As Dictionary(Of String, String)) As List(Of DataRow)
        Dim Righe As New List(Of DataRow)
        For Each NomeColonna As String In Chiavi.Keys
            If Not dt.Columns.Contains(NomeColonna) Then Return Righe
        Next

        For Each Riga As DataRow In dt.Rows
            If Riga.RowState = DataRowState.Deleted OrElse Riga.RowState = DataRowState.Detached Then Continue For
            Dim Uguale As Boolean = True
            For Each Chiave As KeyValuePair(Of String, String) In Chiavi
                Dim Valore As String = If(Chiave.Value, String.Empty)
                Dim ValoreRiga As String = Riga(Chiave.Key).ToString
                If Valore.Trim.Length = 0 Then
                    If ValoreRiga.Trim.Length > 0 Then Uguale = False
                ElseIf ValoreRiga <> Valore Then
                    Uguale = False
                End If
                If Not Uguale Then Exit For
            Next
            If Uguale Then Righe.Add(Riga)
        Next
        Return Righe
    End Function

#End Region

#Region " Funzioni "

    ''' <summary>
    ''' Chunk index of a table: Ceiling(highest Codice / RecordMAX) of its current rows. A table
    ''' without rows gives the chunk it was created for here (Gestione_List), otherwise 0.
    ''' </summary>
    Public Function GetIndiceTabella(ByVal dt As DataTable) As Integer
        If dt Is Nothing Then Return 0
        Dim Codice As Integer = GetLastCode(dt)
        If Codice > 0 Then Return IndiceCodice(Codice)
        If IndiciTabelle.ContainsKey(dt) Then Return IndiciTabelle(dt)
        Return 0
    End Function

    ''' <summary>
    ''' Highest Codice among the current rows of dt, 0 when it has none.
    ''' </summary>
    Public Function GetLastCode(ByVal dt As DataTable) As Integer
        Dim Massimo As Integer = 0
        If dt Is Nothing OrElse Not dt.Columns.Contains(NameOf(ArchiviClass.Codice)) Then Return 0
        For Each Riga As DataRow In dt.Rows
            If Riga.RowState = DataRowState.Deleted OrElse Riga.RowState = DataRowState.Detached Then Continue For
            Dim Valore As Object = ConvertiValore(Riga(NameOf(ArchiviClass.Codice)), GetType(Integer))
            If Valore IsNot DBNull.Value AndAlso CInt(Valore) > Massimo Then Massimo = CInt(Valore)
        Next
        Return Massimo
    End Function

    ''' <summary>
    ''' Collects, for every COMBO field of the archive, the distinct non-blank values its records
    ''' hold (read again from the files, so what was just saved counts), sorted without regard to
    ''' case, and writes them to Dati\&lt;X&gt;\ValoriCombo.xml: one table per field, named C&lt;n&gt;,
    ''' with the column Valore (the layout of the COMBO DROPDOWN lists in DefinizioneCampi).
    ''' Returns the lists by field code. Gestione_List and dtGestioneGlobale are not touched.
    ''' </summary>
    Public Function GenerateAllComboValues(ByVal NomeArchivio As String) As Dictionary(Of Integer, List(Of String))
        Dim Lettore As New Archivi With {.ConfigurazioniSoftware = Me.ConfigurazioniSoftware}
        Lettore.GeneraArchivioCompleto(NomeArchivio)

        Dim Risultato As New Dictionary(Of Integer, List(Of String))
        Using ds As New DataSet("ValoriCombo")
            For Each Campo As KeyValuePair(Of String, String) In Lettore.TipiCampi
                If Campo.Value <> CampiStandard.Combo_Codice Then Continue For

                Dim Valori As New SortedSet(Of String)(StringComparer.CurrentCultureIgnoreCase)
                For Each Riga As DataRow In Lettore.dtGestioneGlobale.Rows
                    If Riga(Campo.Key) Is DBNull.Value Then Continue For
                    Dim Valore As String = Riga(Campo.Key).ToString.Trim
                    If Valore.Length > 0 Then Valori.Add(Valore)
                Next

                Risultato.Add(CInt(Campo.Key.Substring(1)), Valori.ToList)

                Dim dtValori As DataTable = ds.Tables.Add(Campo.Key)
                dtValori.Columns.Add("Valore", GetType(String))
                For Each Valore As String In Valori
                    dtValori.Rows.Add(Valore)
                Next
            Next

            Dim Percorso As String = PercorsoArchivio(NomeArchivio)
            IO.Directory.CreateDirectory(Percorso)
            Using fs As New IO.FileStream(Percorso & "ValoriCombo.xml", IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
                ds.WriteXml(fs, XmlWriteMode.WriteSchema)
            End Using
        End Using

        Return Risultato
    End Function

    ''' <summary>
    ''' Fills dtFoto with the extra photos of one item, read from Dati\&lt;X&gt;\Foto\&lt;Codice&gt;.xml
    ''' (the file's first table; its columns are kept, and Nome is always there). A missing or
    ''' unreadable file leaves dtFoto empty.
    ''' </summary>
    Public Sub FotoLoadTable(ByVal Collezione As String, ByVal Codice As String)
        Dim dtNew As DataTable = NuovaTabellaFoto()
        Dim NomeFileFoto As String = PercorsoArchivio(Collezione) & "Foto\" & Codice.Trim & ".xml"

        If IO.File.Exists(NomeFileFoto) Then
            Try
                Using ds As New DataSet
                    Using fs As New IO.FileStream(NomeFileFoto, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                        ds.ReadXml(fs, XmlReadMode.Auto)
                    End Using
                    If ds.Tables.Count > 0 Then
                        Dim dtFile As DataTable = ds.Tables(0)
                        For Each Colonna As DataColumn In dtFile.Columns
                            If Not dtNew.Columns.Contains(Colonna.ColumnName) Then
                                dtNew.Columns.Add(Colonna.ColumnName, Colonna.DataType)
                            End If
                        Next
                        For Each Riga As DataRow In dtFile.Rows
                            dtNew.ImportRow(Riga)
                        Next
                    End If
                End Using
            Catch ex As Exception
                dtNew = NuovaTabellaFoto()
            End Try
        End If

        _dtFoto = dtNew
    End Sub

    Private Shared Function NuovaTabellaFoto() As DataTable
        Dim dtNew As New DataTable("Foto")
        dtNew.Columns.Add("Nome", GetType(String))
        Return dtNew
    End Function

#End Region

End Class

''' <summary>
''' Names of the fixed record columns, used through NameOf.
''' </summary>
Public Class ArchiviClass
    Public Property Codice As Integer
    Public Property Foto As String
    Public Property Foto2 As String
End Class
