' Keeps the catalogue list in memory as a DataTable and persists it to Cataloghi.xml in the
' configured database folder. Reads go through Load, GetCatalogo or GetCatalogoRow, which fill the
' table through LoadTable whenever it has no rows. Save edits a row in place and then rewrites the
' whole file through SaveTable. ConfigurazioniSoftware must be assigned before any of these calls,
' because both the file path and the XML loading go through it.
Imports FunzioniComuni

Public Class Cataloghi
    Private _ConfigurazioniSoftware As ConfigurazioniSoftware
    Public Property ConfigurazioniSoftware() As ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get
        Set(value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty table without columns; LoadTable adds them, so reads before loading see
    ''' no rows.
    ''' </summary>
    Private _dtArchivio As New DataTable
    Public Property dtArchivio() As DataTable
        Get
            Return _dtArchivio
        End Get
        Set(value As DataTable)
            _dtArchivio = value
        End Set
    End Property

    ''' <summary>
    ''' The path is built by plain concatenation, so PercorsoFilesDB must already end with a path
    ''' separator.
    ''' </summary>
    Private ReadOnly Property NomeFileArchivio As String
        Get
            Return ConfigurazioniSoftware.PercorsoFilesDB & "Cataloghi.xml"
        End Get
    End Property

    Private ReadOnly FunzioniFiles As New GestioneFiles
    Public Sub LoadTable()
        ' Columns are defined only when the table has none. A later call skips straight to reading
        ' the file, so this schema must match what SaveTable writes.
        With dtArchivio.Columns
            If .Count = 0 Then
                .Add("Catalogo", GetType(String))
                .Add("Descrizione", GetType(String))
                .Add("Foto", GetType(Boolean))
                .Add("LastSort", GetType(String))
                .Add("LastLayout", GetType(Integer))
                .Add("Sfondo", GetType(String))
                .Add("ExcelSaltoPagina", GetType(Integer))
                .Add("ShowID", GetType(Boolean))
                ' This column stores a whole list object in one cell, which GetCatalogo reads back
                ' with a DirectCast.
                .Add("RicercaCampiNotVisible", GetType(List(Of Integer)))
                .Add("RicercaFotoPerc", GetType(Integer))
            End If
        End With

        'Carico il DataTable
        If FunzioniFiles.File.TestaEsistenza(NomeFileArchivio) Then
            ConfigurazioniSoftware.FastOpenXml(New List(Of DataTable) From {dtArchivio}, NomeFileArchivio)
        End If
    End Sub

    Public Function Load() As List(Of CatalogoClass)
        ' The table is reloaded whenever it has no rows, so a catalogue file with no records is
        ' read again on each call.
        If dtArchivio Is Nothing OrElse (dtArchivio IsNot Nothing AndAlso dtArchivio.Rows.Count = 0) Then
            LoadTable()
        End If

        'Imposto l'elenco dei cataloghi...
        Dim Result As New List(Of CatalogoClass)
        ' An empty filter selects all rows, sorted by catalogue code.
        For Each dr As DataRow In dtArchivio.Select(String.Empty, "Catalogo")
            Dim Catalogo As New CatalogoClass

            ' Only these fields are copied. HasFoto, LastSort, LastLayout and
            ' RicercaCampiNotVisible keep the CatalogoClass defaults, so GetCatalogo is the method
            ' that returns them.
            With dr
                Catalogo.Codice = .Item("Catalogo").ToString
                Catalogo.Descrizione = .Item("Descrizione").ToString

                ' A DBNull cell leaves the property at its default; for example, an empty
                ' RicercaFotoPerc stays 100.
                If .Item("Sfondo") IsNot DBNull.Value Then
                    Catalogo.Sfondo = .Item("Sfondo").ToString
                End If

                If .Item("ExcelSaltoPagina") IsNot DBNull.Value Then
                    Catalogo.ExcelSaltoPagina = DirectCast(.Item("ExcelSaltoPagina"), Integer)
                End If

                If .Item("ShowID") IsNot DBNull.Value Then
                    Catalogo.ShowID = DirectCast(.Item("ShowID"), Boolean)
                End If

                If .Item("RicercaFotoPerc") IsNot DBNull.Value Then
                    Catalogo.RicercaFotoPerc = DirectCast(.Item("RicercaFotoPerc"), Integer)
                End If
            End With

            Result.Add(Catalogo)
        Next

        Return Result
    End Function

    Public Function GetCatalogo(ByVal CodiceCatalogo As String) As CatalogoClass
        ' An unknown code yields a blank CatalogoClass with defaults rather than Nothing, so a
        ' miss is recognisable only by its empty Codice.
        Dim Result As New CatalogoClass

        Dim rw As DataRow = GetCatalogoRow(CodiceCatalogo)
        If rw IsNot Nothing Then
            With rw
                Result.Codice = .Item("Catalogo").ToString
                Result.Descrizione = .Item("Descrizione").ToString
                ' Foto is converted without a DBNull check, so this column must hold a value in
                ' every stored row.
                Result.HasFoto = CBool(.Item("Foto"))

                If .Item("LastSort") IsNot DBNull.Value Then
                    Result.LastSort = .Item("LastSort").ToString
                End If

                If .Item("LastLayout") IsNot DBNull.Value Then
                    Result.LastLayout = DirectCast(.Item("LastLayout"), Enums.GestioneArchiviLayout)
                End If

                If .Item("Sfondo") IsNot DBNull.Value Then
                    Result.Sfondo = .Item("Sfondo").ToString
                End If

                If .Item("ExcelSaltoPagina") IsNot DBNull.Value Then
                    Result.ExcelSaltoPagina = DirectCast(.Item("ExcelSaltoPagina"), Integer)
                End If

                If .Item("ShowID") IsNot DBNull.Value Then
                    Result.ShowID = DirectCast(.Item("ShowID"), Boolean)
                End If

                If .Item("RicercaCampiNotVisible") IsNot DBNull.Value Then
                    Result.RicercaCampiNotVisible = DirectCast(.Item("RicercaCampiNotVisible"), List(Of Integer))
                End If

                If .Item("RicercaFotoPerc") IsNot DBNull.Value Then
                    Result.RicercaFotoPerc = DirectCast(.Item("RicercaFotoPerc"), Integer)
                End If
            End With
        End If

        Return Result
    End Function

    Public Function GetCatalogoRow(ByVal CodiceCatalogo As String) As DataRow
        If dtArchivio Is Nothing OrElse (dtArchivio IsNot Nothing AndAlso dtArchivio.Rows.Count = 0) Then
            LoadTable()
        End If

        ' Single quotes are doubled to keep the filter expression valid. The second clause matches
        ' the code with underscores turned into spaces, so "Linea_A" finds a row stored as either
        ' "Linea_A" or "Linea A". This pairs with the folder naming in GetPath.
        Dim dv As New DataView(dtArchivio, "Catalogo = '" & CodiceCatalogo.Replace("'", "''") & "' OR Catalogo = '" & CodiceCatalogo.Replace("'", "''").Replace("_", " ") & "'", String.Empty, DataViewRowState.CurrentRows)
        If dv.Count > 0 Then
            ' If both spellings exist, the first row in the view is returned.
            Return dv.Item(0).Row()
        Else
            dv.Dispose()

            Return Nothing
        End If
    End Function

    Public Function GetPath(ByVal CodiceCatalogo As String) As String
        ' Folder names use underscores instead of spaces: "Linea A" maps to PercorsoFilesDB &
        ' "Linea_A".
        Dim NuovoPercorso As String = ConfigurazioniSoftware.PercorsoFilesDB & CodiceCatalogo.Replace(" ", "_")

        'Verifico se esiste il percorso con gli spazi
        If FunzioniFiles.Directory.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesDB & CodiceCatalogo) AndAlso FunzioniFiles.Directory.TestaEsistenza(NuovoPercorso) = False AndAlso CodiceCatalogo.Contains(" ") Then
            My.Computer.FileSystem.CopyDirectory(ConfigurazioniSoftware.PercorsoFilesDB & CodiceCatalogo, NuovoPercorso)
        End If

        Return NuovoPercorso
    End Function

    Public Sub Save(ByVal Catalogo As CatalogoClass)
        'Ricerco il record in base al Codice...
        Dim rw As DataRow = GetCatalogoRow(Catalogo.Codice)

        'Se non esiste... Lo aggiungo ;-)
        If rw Is Nothing Then
            rw = dtArchivio.Rows.Add
        End If

        'Aggiorno il record...
        rw.Item("Catalogo") = Catalogo.Codice
        rw.Item("Descrizione") = Catalogo.Descrizione
        rw.Item("Foto") = Catalogo.HasFoto
        rw.Item("LastSort") = Catalogo.LastSort
        rw.Item("LastLayout") = Catalogo.LastLayout
        rw.Item("Sfondo") = Catalogo.Sfondo
        rw.Item("ExcelSaltoPagina") = Catalogo.ExcelSaltoPagina
        rw.Item("ShowID") = Catalogo.ShowID
        rw.Item("RicercaCampiNotVisible") = Catalogo.RicercaCampiNotVisible
        rw.Item("RicercaFotoPerc") = Catalogo.RicercaFotoPerc

        ' Each save rewrites the entire file.
        SaveTable()
    End Sub

    Public Sub SaveTable()
        ' A DataTable can belong to only one DataSet at a time. The table is therefore attached
        ' just for writing and detached again by Tables.Clear, which leaves it free for the next
        ' call.
        Using ds As New DataSet

            'Assegno le tabelle...
            With ds
                .Tables.Add(dtArchivio)
                ' The schema is written with the data so the column types are available when the
                ' file is read back.
                .WriteXml(NomeFileArchivio, XmlWriteMode.WriteSchema)
                .Tables.Clear()
            End With
        End Using
    End Sub
End Class
