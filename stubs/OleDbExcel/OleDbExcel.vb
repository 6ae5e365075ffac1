' Stand-in for System.Data.OleDb's OleDbConnection and OleDbDataAdapter as Utilita's XLS to XML
' conversion uses them on a workbook through the Jet (.xls) and ACE (.xlsx) providers, which are
' Windows-only: the connection string's Data Source names the file, the command
' "select * from [Sheet$]" names the sheet, and Fill reads it through NPOI (HSSF or XSSF) into
' the DataSet, honouring TableMappings. As those providers do by default (HDR=Yes), the first
' row gives the column names (F1, F2... where blank) and the rows below are the records; a
' column whose values are all numbers is Double, all dates DateTime, all true/false Boolean,
' otherwise String. Rows with no cell at all are left out.
Imports System.Data.Common
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports NPOI.SS.UserModel

Namespace OleDbExcel

    ''' <summary>The workbook named by the connection string; it holds nothing open.</summary>
    Public Class OleDbConnection
        Implements IDisposable

        Public Property ConnectionString As String

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>The Data Source part of the connection string, without its quotes.</summary>
        Public ReadOnly Property DataSource As String
            Get
                Return Regex.Match(ConnectionString, "Data Source\s*=\s*'?([^';]*)'?", RegexOptions.IgnoreCase).Groups(1).Value.Trim
            End Get
        End Property

        Public Sub Open()
        End Sub

        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    ''' <summary>Fills a DataSet with the sheet named in "select * from [Sheet$]".</summary>
    Public Class OleDbDataAdapter
        Inherits DataAdapter

        Private ReadOnly Comando As String
        Private ReadOnly Connessione As OleDbConnection

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            Comando = selectCommandText
            Connessione = selectConnection
        End Sub

        ''' <summary>The sheet's records as the source table "Table", mapped by TableMappings.</summary>
        Public Overrides Function Fill(ByVal dataSet As DataSet) As Integer
            Using Foglio As DataTable = LeggiFoglio(), Lettore As DataTableReader = Foglio.CreateDataReader()
                Return Fill(dataSet, "Table", Lettore, 0, 0)
            End Using
        End Function

        Private Function LeggiFoglio() As DataTable
            Dim NomeFoglio As String = Regex.Match(Comando, "\[([^\]]*?)\$?\]").Groups(1).Value
            Dim Righe As New List(Of Object())
            Dim Intestazioni As Object() = Nothing
            Using Flusso As New FileStream(Connessione.DataSource, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim Cartella As IWorkbook = WorkbookFactory.Create(Flusso)
                Dim Foglio As ISheet = Cartella.GetSheet(NomeFoglio)
                If Foglio Is Nothing Then Throw New InvalidOperationException("'" & NomeFoglio & "$' is not a sheet of " & Connessione.DataSource)
                For n As Integer = Foglio.FirstRowNum To Foglio.LastRowNum
                    Dim Riga As IRow = Foglio.GetRow(n)
                    If Riga Is Nothing OrElse Riga.LastCellNum <= 0 Then Continue For
                    Dim Valori(Riga.LastCellNum - 1) As Object
                    For c As Integer = 0 To Valori.Length - 1
                        Valori(c) = Valore(Riga.GetCell(c))
                    Next
                    If Intestazioni Is Nothing Then Intestazioni = Valori Else Righe.Add(Valori)
                Next
                Cartella.Close()
            End Using

            Dim Tabella As New DataTable("Table")
            If Intestazioni Is Nothing Then Return Tabella
            Dim Colonne As Integer = Math.Max(Intestazioni.Length, If(Righe.Count = 0, 0, Righe.Max(Function(r) r.Length)))
            For c As Integer = 0 To Colonne - 1
                Dim Nome As String = If(c < Intestazioni.Length AndAlso Intestazioni(c) IsNot DBNull.Value, Convert.ToString(Intestazioni(c), CultureInfo.CurrentCulture).Trim, String.Empty)
                If Nome.Length = 0 OrElse Tabella.Columns.Contains(Nome) Then Nome = "F" & (c + 1)
                Dim Indice As Integer = c
                Dim Presenti As List(Of Object) = Righe.Where(Function(r) Indice < r.Length AndAlso r(Indice) IsNot DBNull.Value).Select(Function(r) r(Indice)).ToList
                Dim Tipo As Type = GetType(String)
                If Presenti.Count > 0 AndAlso Presenti.All(Function(v) v.GetType Is Presenti(0).GetType) Then Tipo = Presenti(0).GetType
                Tabella.Columns.Add(Nome, Tipo)
            Next
            For Each Valori As Object() In Righe
                Dim Nuova As DataRow = Tabella.NewRow
                For c As Integer = 0 To Valori.Length - 1
                    If Valori(c) Is DBNull.Value Then Continue For
                    If Tabella.Columns(c).DataType Is GetType(String) Then Nuova(c) = Convert.ToString(Valori(c), CultureInfo.CurrentCulture) Else Nuova(c) = Valori(c)
                Next
                Tabella.Rows.Add(Nuova)
            Next
            Return Tabella
        End Function

        ''' <summary>A cell's value as Double, Date, Boolean or String; DBNull when blank or an error.</summary>
        Private Shared Function Valore(ByVal Cella As ICell) As Object
            If Cella Is Nothing Then Return DBNull.Value
            Dim Tipo As CellType = Cella.CellType
            If Tipo = CellType.Formula Then Tipo = Cella.CachedFormulaResultType
            Select Case Tipo
                Case CellType.Numeric
                    If DateUtil.IsCellDateFormatted(Cella) Then Return Cella.DateCellValue.Value
                    Return Cella.NumericCellValue
                Case CellType.String
                    If Cella.StringCellValue.Length = 0 Then Return DBNull.Value
                    Return Cella.StringCellValue
                Case CellType.Boolean
                    Return Cella.BooleanCellValue
                Case Else
                    Return DBNull.Value
            End Select
        End Function

    End Class

End Namespace
