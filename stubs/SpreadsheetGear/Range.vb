' Stand-in for SpreadsheetGear's IRange, IFont and IBorders (SpreadsheetGear is not served by any
' registry): a rectangle of cells on an IWorksheet, zero-based. Indexing a range is relative to its
' top-left cell, so on a sheet's Cells it is absolute.
Namespace SpreadsheetGear

    ''' <summary>What the sheet keeps for one cell: its value and its format.</summary>
    Friend Class CellData
        Public Value As Object
        Public Bold, WrapText As Boolean
        Public HorizontalAlignment As HAlign
        Public VerticalAlignment As VAlign
        Public Border As LineStyle
        Public BorderColor As Color = Color.Empty
        Public NumberFormat As String = String.Empty
        Public IndentLevel As Integer

        ''' <summary>The text the cell shows: numbers through NumberFormat when it is a .NET-compatible pattern.</summary>
        Public Function Text() As String
            If Value Is Nothing OrElse Value Is DBNull.Value Then Return String.Empty
            If TypeOf Value Is Date Then Return CDate(Value).ToShortDateString
            If IsNumeric(Value) AndAlso Not TypeOf Value Is String AndAlso Not TypeOf Value Is Boolean AndAlso NumberFormat.Length > 0 AndAlso NumberFormat <> "@" Then
                Try
                    Return CDbl(Value).ToString(NumberFormat)
                Catch ex As FormatException
                End Try
            End If
            Return Value.ToString
        End Function
    End Class

    Public Class IRange
        Private Enum Vista
            Cells
            Rows
            Columns
        End Enum

        Friend ReadOnly Sheet As IWorksheet
        Friend ReadOnly Row1, Column1, Row2, Column2 As Integer
        Private ReadOnly Kind As Vista

        Friend Sub New(ByVal Sheet As IWorksheet, ByVal Row1 As Integer, ByVal Column1 As Integer, ByVal Row2 As Integer, ByVal Column2 As Integer, Optional ByVal Kind As Integer = 0)
            Me.Sheet = Sheet
            Me.Row1 = Math.Max(0, Math.Min(Row1, Row2)) : Me.Row2 = Math.Min(IWorksheet.MaxRow, Math.Max(Row1, Row2))
            Me.Column1 = Math.Max(0, Math.Min(Column1, Column2)) : Me.Column2 = Math.Min(IWorksheet.MaxColumn, Math.Max(Column1, Column2))
            Me.Kind = CType(Kind, Vista)
        End Sub

        Default Public ReadOnly Property Item(ByVal Row As Integer, ByVal Column As Integer) As IRange
            Get
                Return New IRange(Sheet, Row1 + Row, Column1 + Column, Row1 + Row, Column1 + Column)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Row1 As Integer, ByVal Column1 As Integer, ByVal Row2 As Integer, ByVal Column2 As Integer) As IRange
            Get
                Return New IRange(Sheet, Me.Row1 + Row1, Me.Column1 + Column1, Me.Row1 + Row2, Me.Column1 + Column2)
            End Get
        End Property

        ''' <summary>An A1-style address: "B3" or "A1:C1".</summary>
        Default Public ReadOnly Property Item(ByVal Address As String) As IRange
            Get
                Dim Parts As String() = Address.Replace("$", String.Empty).ToUpperInvariant.Split(":"c)
                Dim Angoli = Parts.Select(Function(p)
                                              Dim Lettere As String = New String(p.TakeWhile(Function(ch) Char.IsLetter(ch)).ToArray)
                                              Dim Colonna As Integer = 0
                                              For Each ch As Char In Lettere
                                                  Colonna = Colonna * 26 + (AscW(ch) - AscW("A"c) + 1)
                                              Next
                                              Return New Point(Colonna - 1, Integer.Parse(p.Substring(Lettere.Length)) - 1)
                                          End Function).ToList
                Dim Ultimo As Point = Angoli(Angoli.Count - 1)
                Return New IRange(Sheet, Row1 + Angoli(0).Y, Column1 + Angoli(0).X, Row1 + Ultimo.Y, Column1 + Ultimo.X)
            End Get
        End Property

        ''' <summary>The top-left cell's value; setting it writes the top-left cell.</summary>
        Public Property Value As Object
            Get
                Dim Cell As CellData = Sheet.GetCell(Row1, Column1)
                Return If(Cell Is Nothing, Nothing, Cell.Value)
            End Get
            Set(ByVal value As Object)
                Sheet.GetOrAddCell(Row1, Column1).Value = value
            End Set
        End Property

        ''' <summary>Sum of the row heights, in points.</summary>
        Public ReadOnly Property Height As Double
            Get
                Return Enumerable.Range(Row1, Row2 - Row1 + 1).Sum(Function(r) Sheet.GetRowHeight(r))
            End Get
        End Property

        ''' <summary>Sum of the column widths, in points.</summary>
        Public ReadOnly Property Width As Double
            Get
                Return Enumerable.Range(Column1, Column2 - Column1 + 1).Sum(Function(c) IWorksheet.WidthToPoints(Sheet.GetColumnWidth(c)))
            End Get
        End Property

        ''' <summary>Width of the first column in characters; setting it sets every column of the range.</summary>
        Public Property ColumnWidth As Double
            Get
                Return Sheet.GetColumnWidth(Column1)
            End Get
            Set(ByVal value As Double)
                For c As Integer = Column1 To Column2
                    Sheet.SetColumnWidth(c, value)
                Next
            End Set
        End Property

        ''' <summary>Height of the first row in points; setting it sets every row of the range.</summary>
        Public Property RowHeight As Double
            Get
                Return Sheet.GetRowHeight(Row1)
            End Get
            Set(ByVal value As Double)
                For r As Integer = Row1 To Row2
                    Sheet.SetRowHeight(r, value)
                Next
            End Set
        End Property

        Private ReadOnly Property Area As Rectangle
            Get
                Return New Rectangle(Column1, Row1, Column2 - Column1 + 1, Row2 - Row1 + 1)
            End Get
        End Property

        ''' <summary>True merges the range into one cell (merged areas it overlaps are undone first);
        ''' False undoes the merged areas it overlaps. A single cell is never merged.</summary>
        Public Property MergeCells As Boolean
            Get
                Return Sheet.Merges.Any(Function(m) m.Contains(Column1, Row1))
            End Get
            Set(ByVal value As Boolean)
                Dim Zona As Rectangle = Area
                Sheet.Merges.RemoveAll(Function(m) m.IntersectsWith(Zona))
                If value AndAlso (Row2 > Row1 OrElse Column2 > Column1) Then Sheet.Merges.Add(Zona)
            End Set
        End Property

        Public Sub Merge()
            MergeCells = True
        End Sub

        ''' <summary>A manual break above the first row of the range.</summary>
        Public Property PageBreak As PageBreak
            Get
                Return If(Sheet.PageBreaks.Contains(Row1), PageBreak.Manual, PageBreak.None)
            End Get
            Set(ByVal value As PageBreak)
                If value = PageBreak.Manual Then Sheet.PageBreaks.Add(Row1) Else Sheet.PageBreaks.Remove(Row1)
            End Set
        End Property

        Public ReadOnly Property EntireRow As IRange
            Get
                Return New IRange(Sheet, Row1, 0, Row2, IWorksheet.MaxColumn)
            End Get
        End Property

        Public ReadOnly Property EntireColumn As IRange
            Get
                Return New IRange(Sheet, 0, Column1, IWorksheet.MaxRow, Column2)
            End Get
        End Property

        ''' <summary>The same cells seen as columns: Count counts columns and AutoFit fits widths.</summary>
        Public ReadOnly Property Columns As IRange
            Get
                Return New IRange(Sheet, Row1, Column1, Row2, Column2, Vista.Columns)
            End Get
        End Property

        ''' <summary>The same cells seen as rows: Count counts rows and AutoFit fits heights.</summary>
        Public ReadOnly Property Rows As IRange
            Get
                Return New IRange(Sheet, Row1, Column1, Row2, Column2, Vista.Rows)
            End Get
        End Property

        Public ReadOnly Property ColumnCount As Integer
            Get
                Return Column2 - Column1 + 1
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Select Case Kind
                    Case Vista.Rows : Return Row2 - Row1 + 1
                    Case Vista.Columns : Return ColumnCount
                    Case Else : Return CInt(Math.Min(Integer.MaxValue, CLng(Row2 - Row1 + 1) * ColumnCount))
                End Select
            End Get
        End Property

        ''' <summary>The cells of the range that hold something, with their row and column.</summary>
        Private Function CelleUsate() As List(Of KeyValuePair(Of Long, CellData))
            Return Sheet.CellMap.Where(Function(kv) IWorksheet.RowOf(kv.Key) >= Row1 AndAlso IWorksheet.RowOf(kv.Key) <= Row2 AndAlso IWorksheet.ColumnOf(kv.Key) >= Column1 AndAlso IWorksheet.ColumnOf(kv.Key) <= Column2).ToList
        End Function

        ''' <summary>On Rows, each row gets the height of its tallest wrapped text (15 points a line);
        ''' otherwise each column gets the width of its longest text line. Cells in merged areas are
        ''' left out, and a column with no text keeps its width.</summary>
        Public Sub AutoFit()
            Dim Misure As New Dictionary(Of Integer, Double)
            For Each kv In CelleUsate()
                Dim r As Integer = IWorksheet.RowOf(kv.Key), c As Integer = IWorksheet.ColumnOf(kv.Key)
                If Sheet.Merges.Any(Function(m) m.Contains(c, r)) Then Continue For
                Dim Righe As String() = kv.Value.Text.Replace(vbCrLf, vbLf).Split(ChrW(10))
                Dim Fattore As Double = If(kv.Value.Bold, 1.1, 1.0)
                Dim Indice As Integer = If(Kind = Vista.Rows, r, c)
                Dim Misura As Double
                If Kind = Vista.Rows Then
                    Dim Caratteri As Double = Math.Max(1, Sheet.GetColumnWidth(c))
                    Misura = IWorksheet.DefaultRowHeight * If(kv.Value.WrapText, Righe.Sum(Function(t) Math.Max(1, Math.Ceiling(t.Length * Fattore / Caratteri))), 1)
                ElseIf Righe.Max(Function(t) t.Length) > 0 Then
                    Misura = Righe.Max(Function(t) t.Length) * Fattore + 1 + 3 * kv.Value.IndentLevel
                Else
                    Continue For
                End If
                Misure(Indice) = Math.Max(Misura, If(Misure.ContainsKey(Indice), Misure(Indice), 0))
            Next
            If Kind = Vista.Rows Then
                For Each r In Sheet.RowHeights.Keys.Where(Function(k) k >= Row1 AndAlso k <= Row2).ToList
                    Sheet.SetRowHeight(r, IWorksheet.DefaultRowHeight)
                Next
                For Each kv In Misure
                    Sheet.SetRowHeight(kv.Key, kv.Value)
                Next
            Else
                For Each kv In Misure
                    Sheet.SetColumnWidth(kv.Key, kv.Value)
                Next
            End If
        End Sub

        ''' <summary>An entire row range removes its rows and an entire column range its columns,
        ''' moving the rest up or left; any other range is cleared.</summary>
        Public Sub Delete()
            If Column1 = 0 AndAlso Column2 = IWorksheet.MaxColumn Then
                Sheet.DeleteLines(True, Row1, Row2)
            ElseIf Row1 = 0 AndAlso Row2 = IWorksheet.MaxRow Then
                Sheet.DeleteLines(False, Column1, Column2)
            Else
                Clear()
            End If
        End Sub

        ''' <summary>Removes values, formats and merged areas inside the range.</summary>
        Public Sub Clear()
            For Each kv In CelleUsate()
                Sheet.CellMap.Remove(kv.Key)
            Next
            Dim Zona As Rectangle = Area
            Sheet.Merges.RemoveAll(Function(m) Zona.Contains(m))
        End Sub

        Private Function Primo() As CellData
            Return If(Sheet.GetCell(Row1, Column1), New CellData)
        End Function

        ''' <summary>Applies a format change to every cell of the range.</summary>
        Friend Sub Formatta(ByVal Modifica As Action(Of CellData))
            For r As Integer = Row1 To Row2
                For c As Integer = Column1 To Column2
                    Modifica(Sheet.GetOrAddCell(r, c))
                Next
            Next
        End Sub

        Public ReadOnly Property Font As IFont
            Get
                Return New IFont(Me)
            End Get
        End Property

        Public ReadOnly Property Borders As IBorders
            Get
                Return New IBorders(Me)
            End Get
        End Property

        Public Property WrapText As Boolean
            Get
                Return Primo.WrapText
            End Get
            Set(ByVal value As Boolean)
                Formatta(Sub(c) c.WrapText = value)
            End Set
        End Property

        Public Property HorizontalAlignment As HAlign
            Get
                Return Primo.HorizontalAlignment
            End Get
            Set(ByVal value As HAlign)
                Formatta(Sub(c) c.HorizontalAlignment = value)
            End Set
        End Property

        Public Property VerticalAlignment As VAlign
            Get
                Return Primo.VerticalAlignment
            End Get
            Set(ByVal value As VAlign)
                Formatta(Sub(c) c.VerticalAlignment = value)
            End Set
        End Property

        ''' <summary>An Excel number format: "@" for text, "#,##0.00", ...; empty for General.</summary>
        Public Property NumberFormat As String
            Get
                Return Primo.NumberFormat
            End Get
            Set(ByVal value As String)
                Formatta(Sub(c) c.NumberFormat = If(value, String.Empty))
            End Set
        End Property

        Public Property IndentLevel As Integer
            Get
                Return Primo.IndentLevel
            End Get
            Set(ByVal value As Integer)
                Formatta(Sub(c) c.IndentLevel = value)
            End Set
        End Property
    End Class

    Public Class IFont
        Private ReadOnly Range As IRange

        Friend Sub New(ByVal Range As IRange)
            Me.Range = Range
        End Sub

        Public Property Bold As Boolean
            Get
                Dim Cell As CellData = Range.Sheet.GetCell(Range.Row1, Range.Column1)
                Return Cell IsNot Nothing AndAlso Cell.Bold
            End Get
            Set(ByVal value As Boolean)
                Range.Formatta(Sub(c) c.Bold = value)
            End Set
        End Property
    End Class

    ''' <summary>The four edges of every cell in the range, set together.</summary>
    Public Class IBorders
        Private ReadOnly Range As IRange

        Friend Sub New(ByVal Range As IRange)
            Me.Range = Range
        End Sub

        Public Property LineStyle As LineStyle
            Get
                Dim Cell As CellData = Range.Sheet.GetCell(Range.Row1, Range.Column1)
                Return If(Cell Is Nothing, LineStyle.None, Cell.Border)
            End Get
            Set(ByVal value As LineStyle)
                Range.Formatta(Sub(c) c.Border = value)
            End Set
        End Property

        ''' <summary>Color.Empty draws the edges in the automatic colour (black).</summary>
        Public Property Color As Color
            Get
                Dim Cell As CellData = Range.Sheet.GetCell(Range.Row1, Range.Column1)
                Return If(Cell Is Nothing, Color.Empty, Cell.BorderColor)
            End Get
            Set(ByVal value As Color)
                Range.Formatta(Sub(c) c.BorderColor = value)
            End Set
        End Property
    End Class

End Namespace
