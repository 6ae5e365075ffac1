' Stand-in for SpreadsheetGear's workbook model (Factory, IWorkbook, IWorksheet, shapes, enums):
' SpreadsheetGear is not served by any registry. The sheets are held in memory here and written
' as .xlsx through NPOI (XlsxWriter.vb). The real library exposes the I-types as interfaces;
' with one implementation each they are plain classes here. Rows and columns are zero-based.
Namespace SpreadsheetGear

    Public Enum PageBreak
        None
        Manual
    End Enum

    Public Enum HAlign
        General
        Left
        Center
        Right
    End Enum

    Public Enum VAlign
        Bottom
        Center
        Top
    End Enum

    Public Enum LineStyle
        None
        Continuous
    End Enum

    Public NotInheritable Class Factory
        Private Sub New()
        End Sub

        ''' <summary>A new workbook holding one empty sheet, "Sheet1".</summary>
        Public Shared Function GetWorkbook() As IWorkbook
            Dim Book As New IWorkbook
            Book.Worksheets.Add()
            Return Book
        End Function
    End Class

    Public Class IWorkbook
        Public ReadOnly Property Worksheets As New IWorksheets

        ''' <summary>The first sheet: the one a viewer shows first.</summary>
        Public ReadOnly Property ActiveWorksheet As IWorksheet
            Get
                Return If(Worksheets.Count > 0, Worksheets(0), Nothing)
            End Get
        End Property

        ''' <summary>Writes every sheet to an Office Open XML workbook (.xlsx), replacing the file.</summary>
        Public Sub SaveAs(ByVal FileName As String)
            XlsxWriter.Save(Me, FileName)
        End Sub
    End Class

    Public Class IWorksheets
        Implements IEnumerable(Of IWorksheet)

        Private ReadOnly Sheets As New List(Of IWorksheet)

        Public ReadOnly Property Count As Integer
            Get
                Return Sheets.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As IWorksheet
            Get
                Return Sheets(Index)
            End Get
        End Property

        ''' <summary>Appends a sheet named "Sheet" and its position (1-based).</summary>
        Public Function Add() As IWorksheet
            Dim Sheet As New IWorksheet With {.Name = "Sheet" & (Sheets.Count + 1).ToString}
            Sheets.Add(Sheet)
            Return Sheet
        End Function

        Public Function GetEnumerator() As IEnumerator(Of IWorksheet) Implements IEnumerable(Of IWorksheet).GetEnumerator
            Return Sheets.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Sheets.GetEnumerator
        End Function
    End Class

    Public Class IWorksheet
        Friend Const MaxRow As Integer = 1048575
        Friend Const MaxColumn As Integer = 16383
        Friend Const DefaultColumnWidth As Double = 8.43
        Friend Const DefaultRowHeight As Double = 15

        ''' <summary>Cells that hold a value or a format, keyed by Key(row, column).</summary>
        Friend CellMap As New Dictionary(Of Long, CellData)
        ''' <summary>Widths in characters and heights in points that differ from the defaults.</summary>
        Friend ColumnWidths As New Dictionary(Of Integer, Double)
        Friend RowHeights As New Dictionary(Of Integer, Double)
        ''' <summary>Merged areas: X/Width are columns, Y/Height are rows.</summary>
        Friend Merges As New List(Of Rectangle)
        ''' <summary>Rows with a manual page break above them.</summary>
        Friend PageBreaks As New HashSet(Of Integer)

        Public Property Name As String
        Public ReadOnly Property WindowInfo As IWorksheetWindowInfo
        Public ReadOnly Property Shapes As IShapes

        Public Sub New()
            WindowInfo = New IWorksheetWindowInfo(Me)
            Shapes = New IShapes(Me)
        End Sub

        ''' <summary>Every cell of the sheet; index it with (row, column) or an "A1:B2" address.</summary>
        Public ReadOnly Property Cells As IRange
            Get
                Return New IRange(Me, 0, 0, MaxRow, MaxColumn)
            End Get
        End Property

        Public ReadOnly Property Range As IRange
            Get
                Return Cells
            End Get
        End Property

        ''' <summary>The smallest area holding every cell with a value or a format (A1 when none).</summary>
        Public ReadOnly Property UsedRange As IRange
            Get
                If CellMap.Count = 0 Then Return New IRange(Me, 0, 0, 0, 0)
                Dim Rows = CellMap.Keys.Select(Function(k) RowOf(k)).ToList
                Dim Cols = CellMap.Keys.Select(Function(k) ColumnOf(k)).ToList
                Return New IRange(Me, Rows.Min, Cols.Min, Rows.Max, Cols.Max)
            End Get
        End Property

        Friend Shared Function Key(ByVal Row As Integer, ByVal Column As Integer) As Long
            Return CLng(Row) * (MaxColumn + 1) + Column
        End Function

        Friend Shared Function RowOf(ByVal CellKey As Long) As Integer
            Return CInt(CellKey \ (MaxColumn + 1))
        End Function

        Friend Shared Function ColumnOf(ByVal CellKey As Long) As Integer
            Return CInt(CellKey Mod (MaxColumn + 1))
        End Function

        Friend Function GetCell(ByVal Row As Integer, ByVal Column As Integer) As CellData
            Dim Cell As CellData = Nothing
            CellMap.TryGetValue(Key(Row, Column), Cell)
            Return Cell
        End Function

        Friend Function GetOrAddCell(ByVal Row As Integer, ByVal Column As Integer) As CellData
            Dim Cell As CellData = GetCell(Row, Column)
            If Cell Is Nothing Then
                Cell = New CellData
                CellMap(Key(Row, Column)) = Cell
            End If
            Return Cell
        End Function

        Friend Function GetColumnWidth(ByVal Column As Integer) As Double
            Dim Width As Double
            Return If(ColumnWidths.TryGetValue(Column, Width), Width, DefaultColumnWidth)
        End Function

        Friend Sub SetColumnWidth(ByVal Column As Integer, ByVal Width As Double)
            Width = Math.Max(0, Math.Min(255, Width))
            If Width = DefaultColumnWidth Then ColumnWidths.Remove(Column) Else ColumnWidths(Column) = Width
        End Sub

        Friend Function GetRowHeight(ByVal Row As Integer) As Double
            Dim Height As Double
            Return If(RowHeights.TryGetValue(Row, Height), Height, DefaultRowHeight)
        End Function

        Friend Sub SetRowHeight(ByVal Row As Integer, ByVal Height As Double)
            Height = Math.Max(0, Math.Min(409.5, Height))
            If Height = DefaultRowHeight Then RowHeights.Remove(Row) Else RowHeights(Row) = Height
        End Sub

        ''' <summary>A column width in characters as points, as Excel draws it at 96 dpi: 7 px a
        ''' character plus 5 px of margin, 0.75 points a pixel (8.43 gives 48 points).</summary>
        Friend Shared Function WidthToPoints(ByVal Characters As Double) As Double
            Return If(Characters <= 0, 0, Math.Truncate(Characters * 7 + 5) * 0.75)
        End Function

        ''' <summary>Removes rows (or columns) First..Last and moves everything after them back.
        ''' Pictures anchored in the removed lines move to First.</summary>
        Friend Sub DeleteLines(ByVal Rows As Boolean, ByVal First As Integer, ByVal Last As Integer)
            Dim n As Integer = Last - First + 1
            Dim Index = Function(k As Long) If(Rows, RowOf(k), ColumnOf(k))
            ' Nothing at or after First: nothing moves (clsExport deletes thousands of empty rows).
            If Not CellMap.Keys.Any(Function(k) Index(k) >= First) AndAlso Not If(Rows, RowHeights, ColumnWidths).Keys.Any(Function(i) i >= First) AndAlso
               Not Merges.Any(Function(m) If(Rows, m.Bottom, m.Right) > First) AndAlso Not (Rows AndAlso PageBreaks.Any(Function(r) r >= First)) AndAlso
               Not Shapes.List.Any(Function(s) If(Rows, s.Row, s.Column) >= First) Then Return

            Dim NewMap As New Dictionary(Of Long, CellData)
            For Each kv In CellMap
                Dim i As Integer = Index(kv.Key)
                If i < First Then
                    NewMap(kv.Key) = kv.Value
                ElseIf i > Last Then
                    NewMap(If(Rows, Key(RowOf(kv.Key) - n, ColumnOf(kv.Key)), Key(RowOf(kv.Key), ColumnOf(kv.Key) - n))) = kv.Value
                End If
            Next
            CellMap = NewMap

            Dim Sizes = If(Rows, RowHeights, ColumnWidths)
            Dim NewSizes As New Dictionary(Of Integer, Double)
            For Each kv In Sizes
                If kv.Key < First Then NewSizes(kv.Key) = kv.Value Else If kv.Key > Last Then NewSizes(kv.Key - n) = kv.Value
            Next
            If Rows Then RowHeights = NewSizes Else ColumnWidths = NewSizes

            ' A merged area loses the removed lines it covers and is dropped when one cell or none is left.
            Dim NewMerges As New List(Of Rectangle)
            For Each m In Merges
                Dim Start As Integer = If(Rows, m.Y, m.X), Finish As Integer = If(Rows, m.Bottom, m.Right) - 1
                Start = If(Start > Last, Start - n, Math.Min(Start, First))
                Finish = If(Finish > Last, Finish - n, Math.Min(Finish, First - 1))
                Dim Area As Rectangle = If(Rows, New Rectangle(m.X, Start, m.Width, Finish - Start + 1), New Rectangle(Start, m.Y, Finish - Start + 1, m.Height))
                If Area.Width > 0 AndAlso Area.Height > 0 AndAlso Area.Width * Area.Height > 1 Then NewMerges.Add(Area)
            Next
            Merges = NewMerges

            If Rows Then PageBreaks = New HashSet(Of Integer)(PageBreaks.Where(Function(r) r < First OrElse r > Last).Select(Function(r) If(r > Last, r - n, r)))

            For Each Shape In Shapes.List
                Dim i As Integer = If(Rows, Shape.Row, Shape.Column)
                If i > Last Then i -= n Else If i >= First Then i = First
                If Rows Then Shape.Row = i Else Shape.Column = i
            Next
        End Sub
    End Class

    Public Class IWorksheetWindowInfo
        Private ReadOnly Sheet As IWorksheet

        Friend Sub New(ByVal Sheet As IWorksheet)
            Me.Sheet = Sheet
        End Sub

        ''' <summary>Distance in points from the sheet's left edge to the left edge of Column.</summary>
        Public Function ColumnToPoints(ByVal Column As Integer) As Double
            Dim Points As Double = Column * IWorksheet.WidthToPoints(IWorksheet.DefaultColumnWidth)
            For Each kv In Sheet.ColumnWidths.Where(Function(w) w.Key < Column)
                Points += IWorksheet.WidthToPoints(kv.Value) - IWorksheet.WidthToPoints(IWorksheet.DefaultColumnWidth)
            Next
            Return Points
        End Function

        ''' <summary>Distance in points from the sheet's top edge to the top edge of Row.</summary>
        Public Function RowToPoints(ByVal Row As Integer) As Double
            Dim Points As Double = Row * IWorksheet.DefaultRowHeight
            For Each kv In Sheet.RowHeights.Where(Function(h) h.Key < Row)
                Points += kv.Value - IWorksheet.DefaultRowHeight
            Next
            Return Points
        End Function
    End Class

    ''' <summary>The pictures of a sheet, in the order they were added.</summary>
    Public Class IShapes
        Private ReadOnly Sheet As IWorksheet
        Friend ReadOnly List As New List(Of IShape)

        Friend Sub New(ByVal Sheet As IWorksheet)
            Me.Sheet = Sheet
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As IShape
            Get
                Return List(Index)
            End Get
        End Property

        ''' <summary>Places the picture in FileName with its top-left corner Left, Top points from
        ''' the sheet's corner and a size of Width x Height points. It is anchored to the cell under
        ''' that corner, so it moves with the cell when earlier rows or columns change size, and
        ''' keeps its size. The file is read when the workbook is saved.</summary>
        Public Function AddPicture(ByVal FileName As String, ByVal Left As Double, ByVal Top As Double, ByVal Width As Double, ByVal Height As Double) As IShape
            If Not IO.File.Exists(FileName) Then Throw New IO.FileNotFoundException("Picture not found.", FileName)
            Dim Shape As New IShape(Me) With {.FileName = FileName, .Width = Width, .Height = Height}
            Dim Edge As Double = 0
            Do While Edge + IWorksheet.WidthToPoints(Sheet.GetColumnWidth(Shape.Column)) <= Left AndAlso Shape.Column < IWorksheet.MaxColumn
                Edge += IWorksheet.WidthToPoints(Sheet.GetColumnWidth(Shape.Column))
                Shape.Column += 1
            Loop
            Shape.OffsetX = Left - Edge
            Edge = 0
            Do While Edge + Sheet.GetRowHeight(Shape.Row) <= Top AndAlso Shape.Row < IWorksheet.MaxRow
                Edge += Sheet.GetRowHeight(Shape.Row)
                Shape.Row += 1
            Loop
            Shape.OffsetY = Top - Edge
            List.Add(Shape)
            Return Shape
        End Function
    End Class

    Public Class IShape
        Private ReadOnly Owner As IShapes
        Friend FileName As String
        Friend Row, Column As Integer
        ''' <summary>Offsets inside the anchor cell and size, in points.</summary>
        Friend OffsetX, OffsetY, Width, Height As Double

        Friend Sub New(ByVal Owner As IShapes)
            Me.Owner = Owner
        End Sub

        Public Sub Delete()
            Owner.List.Remove(Me)
        End Sub
    End Class

End Namespace
