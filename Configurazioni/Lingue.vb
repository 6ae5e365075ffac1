' Reads the language list and the per-language description strings from Lingue.xml in the
' configured XML folder. Load returns each row of the "Lingue" table as an ID/description pair.
' LoadDescrizioni first scans that same table to find the user's language, then reads the
' "Descrizioni" table using only that language's column. ConfigurazioniSoftware must be assigned
' before either call, because both the file path and the XML reading go through it.
Option Explicit On
Option Strict On
Imports FunzioniComuni
Public Class Lingue
    Public Sub New()
    End Sub

    Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

#Region "LOAD/SAVE"
    Private ReadOnly FunzioniFiles As New GestioneFiles
    Private ReadOnly NomeXML As String = "Lingue.xml"
    Private ReadOnly Property FileArchivio As String
        Get
            ' No separator is inserted here, so PercorsoFilesXML has to end with one for the path
            ' to be valid.
            Return Me.ConfigurazioniSoftware.PercorsoFilesXML & Me.NomeXML
        End Get
    End Property

    Public Function Load() As List(Of GenericListClass)
        Dim ArrObj As New List(Of GenericListClass)
        ' A missing file yields an empty list rather than an error.
        If Not FunzioniFiles.File.TestaEsistenza(Me.FileArchivio) Then
            Return ArrObj
        End If

        Dim XTable As New DataTable()
        With XTable
            With .Columns
                .Add("Progressivo", GetType(Int32))
                .Add("Lingua", GetType(String))
            End With
            .TableName = "Lingue"
        End With

        Dim XTables As New List(Of DataTable)
        XTables.Add(XTable)

        ' The table gets its name and typed columns before FastOpenXml receives it, and the rows
        ' read below are whatever that call leaves in it.
        Me.ConfigurazioniSoftware.FastOpenXml(XTables, Me.FileArchivio)

        'Carica Dati
        For Each XRow As DataRow In XTable.Rows
            Dim ClsGen As New GenericListClass

            'Caricamento proprieta
            ClsGen.ID = DirectCast(XRow("Progressivo"), Integer)
            ' Looking up "LINGUA" still finds the "Lingua" column, because DataTable column names
            ' resolve case-insensitively when there is no exact match.
            ClsGen.Descrizione = XRow("LINGUA").ToString.Trim

            'Aggiunge Listbox
            ArrObj.Add(ClsGen)
        Next

        XTable.Dispose()

        Return ArrObj
    End Function

    Public Function LoadDescrizioni() As Dictionary(Of Integer, String)
        Dim ArrObj As New Dictionary(Of Integer, String)
        Dim XTable As New DataTable
        Dim XTableValori As New DataTable()

        With XTable
            With .Columns
                .Add("Progressivo", GetType(Int32))
                .Add("Lingua", GetType(String))
            End With
            .TableName = "Lingue"
        End With

        Dim XTables As New List(Of DataTable)
        XTables.Add(XTable)

        Me.ConfigurazioniSoftware.FastOpenXml(XTables, Me.FileArchivio)

        Dim NomeColonnaValori As String = String.Empty
        For Each XRow As DataRow In XTable.Rows
            ' The match against the user's language ignores case, and that row's Progressivo picks
            ' the value column, so Progressivo 3 gives "Lingua3".
            If XRow("LINGUA").ToString.ToUpper = Me.ConfigurazioniSoftware.CurrentOptions.LinguaUtente.ToUpper Then
                NomeColonnaValori = "Lingua" & XRow("Progressivo").ToString
                Exit For
            End If
        Next

        If NomeColonnaValori = String.Empty Then
            ' An unknown or unset user language falls back to the first language column.
            NomeColonnaValori = "Lingua1"
        End If

        With XTableValori
            With .Columns
                .Add("Progressivo", GetType(Int32))
                .Add(NomeColonnaValori, GetType(String))
            End With
            .TableName = "Descrizioni"
        End With

        ' The second read reuses the list with only the descriptions table, whose columns are
        ' limited to Progressivo and the chosen language.
        XTables.Clear()
        XTables.Add(XTableValori)
        Me.ConfigurazioniSoftware.FastOpenXml(XTables, Me.FileArchivio)

        'Carica Dati
        For Each XRow As DataRow In XTableValori.Rows
            If XRow Is Nothing Then Continue For

            Dim Progressivo As Integer
            Try
                ' Rows whose Progressivo cannot be converted are skipped instead of aborting the
                ' whole load.
                Progressivo = Convert.ToInt32(XRow("Progressivo"))
            Catch ex As Exception
                Continue For
            End Try

            Dim Descrizione As String = String.Empty
            If XTableValori.Columns.Contains(NomeColonnaValori) AndAlso Not IsDBNull(XRow(NomeColonnaValori)) Then
                Descrizione = XRow(NomeColonnaValori).ToString
            Else
                ' If the chosen column is absent or null for this row, the first non-null column
                ' other than Progressivo is used; if there is none, the description stays empty.
                If XTableValori.Columns.Count > 1 Then
                    For Each Colonna As DataColumn In XTableValori.Columns
                        If Colonna.ColumnName = "Progressivo" Then Continue For
                        If Not IsDBNull(XRow(Colonna.ColumnName)) Then
                            Descrizione = XRow(Colonna.ColumnName).ToString
                            Exit For
                        End If
                    Next
                End If
            End If

            ' Duplicate Progressivo values do not throw: the later row overwrites the earlier one.
            If ArrObj.ContainsKey(Progressivo) Then
                ArrObj.Item(Progressivo) = Descrizione
            Else
                ArrObj.Add(Progressivo, Descrizione)
            End If
        Next

        XTable.Dispose()
        XTableValori.Dispose()

        Return ArrObj
    End Function


#End Region

End Class
