' Stand-in for SpreadsheetGear.Windows.Forms.WorkbookDesigner (SpreadsheetGear is not served by any
' registry): a window that shows a workbook's sheets in a read-only grid, pictures included, and
' saves the workbook as .xlsx.
Namespace SpreadsheetGear.Windows.Forms

    Public Class WorkbookDesigner
        Inherits Form

        ' The grid keeps its own font: the window's font is the program's, set from outside.
        Private ReadOnly Griglia As New DataGridView With {.Dock = DockStyle.Fill, .VirtualMode = True, .ReadOnly = True,
            .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .AllowUserToResizeRows = False, .RowHeadersWidth = 60,
            .BackgroundColor = Color.White, .SelectionMode = DataGridViewSelectionMode.CellSelect, .Font = New Font(FontFamily.GenericSansSerif, 9)}
        Private ReadOnly Strumenti As New ToolStrip With {.Dock = DockStyle.Top, .GripStyle = ToolStripGripStyle.Hidden}
        Private ReadOnly btnSalva As New ToolStripButton("Save as Excel workbook (.xlsx)...")
        Private ReadOnly cmbFogli As New ToolStripComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        Private ReadOnly Miniature As New Dictionary(Of IShape, Image)
        Private Foglio As IWorksheet
        Private FontGrassetto As Font

        ''' <summary>The workbook shown; set it before the window opens.</summary>
        Public Property Workbook As IWorkbook

        Public Sub New()
            Me.Size = New Size(1000, 700)
            Me.StartPosition = FormStartPosition.CenterScreen
            Strumenti.Items.AddRange(New ToolStripItem() {btnSalva, New ToolStripSeparator, New ToolStripLabel("Sheet:"), cmbFogli})
            Griglia.DefaultCellStyle.SelectionBackColor = Color.LightSteelBlue
            Griglia.DefaultCellStyle.SelectionForeColor = Color.Black
            Me.Controls.Add(Griglia)
            Me.Controls.Add(Strumenti)
            AddHandler btnSalva.Click, AddressOf btnSalva_Click
            AddHandler cmbFogli.SelectedIndexChanged, Sub() MostraFoglio(Workbook.Worksheets(cmbFogli.SelectedIndex))
            AddHandler Griglia.CellValueNeeded, AddressOf Griglia_CellValueNeeded
            AddHandler Griglia.CellFormatting, AddressOf Griglia_CellFormatting
            AddHandler Griglia.CellPainting, AddressOf Griglia_CellPainting
            AddHandler Griglia.Paint, AddressOf Griglia_Paint
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            If Workbook Is Nothing Then Return
            For Each ws As IWorksheet In Workbook.Worksheets
                cmbFogli.Items.Add(ws.Name)
            Next
            If cmbFogli.Items.Count > 0 Then cmbFogli.SelectedIndex = 0
        End Sub

        ''' <summary>Column letters for a zero-based column: 0 is A, 26 is AA.</summary>
        Private Shared Function Lettere(ByVal Colonna As Integer) As String
            Dim Testo As String = String.Empty
            Colonna += 1
            Do While Colonna > 0
                Testo = ChrW(AscW("A"c) + (Colonna - 1) Mod 26) & Testo
                Colonna = (Colonna - 1) \ 26
            Loop
            Return Testo
        End Function

        Private Sub MostraFoglio(ByVal ws As IWorksheet)
            Foglio = ws
            Dim Usata As IRange = ws.UsedRange
            Dim Colonne As Integer = Math.Max(Usata.Column2, ws.Shapes.List.Select(Function(s) s.Column).DefaultIfEmpty(0).Max) + 1
            Dim Righe As Integer = Math.Max(Usata.Row2, ws.Shapes.List.Select(Function(s) s.Row).DefaultIfEmpty(0).Max) + 1
            Griglia.RowCount = 0
            Griglia.Columns.Clear()
            For c As Integer = 0 To Colonne - 1
                Griglia.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = Lettere(c), .SortMode = DataGridViewColumnSortMode.NotSortable,
                    .Width = Math.Max(2, CInt(IWorksheet.WidthToPoints(ws.GetColumnWidth(c)) / 0.75))})
            Next
            Griglia.RowTemplate.Height = CInt(IWorksheet.DefaultRowHeight / 0.75)
            Griglia.RowCount = Righe
            For Each kv In ws.RowHeights.Where(Function(h) h.Key < Righe)
                Griglia.Rows(kv.Key).Height = Math.Max(2, CInt(kv.Value / 0.75))
            Next
        End Sub

        Private Sub Griglia_CellValueNeeded(ByVal sender As Object, ByVal e As DataGridViewCellValueEventArgs)
            Dim Cella As CellData = Foglio.GetCell(e.RowIndex, e.ColumnIndex)
            If Cella IsNot Nothing Then e.Value = Cella.Text
        End Sub

        Private Sub Griglia_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
            Dim Cella As CellData = Foglio.GetCell(e.RowIndex, e.ColumnIndex)
            If Cella Is Nothing Then Return
            ' Only bold, wrapping and alignment from the cell reach the grid: borders, border
            ' colours and indents stored on the cell are not drawn, and merged ranges are not
            ' joined, unlike SpreadsheetGear's workbook view, which shows them.
            If Cella.Bold Then
                If FontGrassetto Is Nothing Then FontGrassetto = New Font(Griglia.Font, FontStyle.Bold)
                e.CellStyle.Font = FontGrassetto
            End If
            e.CellStyle.WrapMode = If(Cella.WrapText, DataGridViewTriState.True, DataGridViewTriState.False)
            Dim Orizzontale As Integer = If(Cella.HorizontalAlignment = HAlign.Center, 1, If(Cella.HorizontalAlignment = HAlign.Right OrElse (Cella.HorizontalAlignment = HAlign.General AndAlso IsNumeric(Cella.Value) AndAlso Not TypeOf Cella.Value Is String), 2, 0))
            Dim Verticale As Integer = If(Cella.VerticalAlignment = VAlign.Top, 0, If(Cella.VerticalAlignment = VAlign.Center, 1, 2))
            ' DataGridViewContentAlignment: TopLeft = 1, each step right doubles, each row down is x16.
            e.CellStyle.Alignment = CType((1 << Orizzontale) << (4 * Verticale), DataGridViewContentAlignment)
        End Sub

        ''' <summary>The row headers show the row numbers.</summary>
        Private Sub Griglia_CellPainting(ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs)
            If e.RowIndex < 0 OrElse e.ColumnIndex >= 0 Then Return
            e.PaintBackground(e.CellBounds, False)
            TextRenderer.DrawText(e.Graphics, (e.RowIndex + 1).ToString, Griglia.Font, e.CellBounds, Color.Black, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            e.Handled = True
        End Sub

        ''' <summary>Pictures are drawn over the cells at their size on the sheet, from the corner of
        ''' the cell they are anchored to, even when that cell is scrolled off.</summary>
        Private Sub Griglia_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
            Dim PrimaRiga As Integer = Griglia.Rows.GetFirstRow(DataGridViewElementStates.Displayed)
            If Foglio Is Nothing OrElse Foglio.Shapes.Count = 0 OrElse PrimaRiga < 0 Then Return
            Dim PrimaColonna As Integer = Enumerable.Range(0, Griglia.ColumnCount).FirstOrDefault(Function(c) Griglia.GetColumnDisplayRectangle(c, True).Width > 0)
            Dim Origine As Point = Griglia.GetCellDisplayRectangle(PrimaColonna, PrimaRiga, False).Location
            Dim Stato = e.Graphics.Save
            e.Graphics.SetClip(Rectangle.FromLTRB(Griglia.RowHeadersWidth, Griglia.ColumnHeadersHeight, Griglia.ClientSize.Width, Griglia.ClientSize.Height))
            ' Pictures are only painted over the grid and cannot be selected, moved or resized,
            ' unlike SpreadsheetGear's designer, where shapes can be edited.
            For Each Shape In Foglio.Shapes.List.Where(Function(s) s.Row < Griglia.RowCount AndAlso s.Column < Griglia.ColumnCount)
                If Not Miniature.ContainsKey(Shape) Then Miniature(Shape) = Miniatura(Shape)
                If Miniature(Shape) Is Nothing Then Continue For
                Dim x As Integer = Origine.X + Math.Sign(Shape.Column - PrimaColonna) * Enumerable.Range(Math.Min(Shape.Column, PrimaColonna), Math.Abs(Shape.Column - PrimaColonna)).Sum(Function(c) Griglia.Columns(c).Width)
                Dim y As Integer = Origine.Y + Math.Sign(Shape.Row - PrimaRiga) * Enumerable.Range(Math.Min(Shape.Row, PrimaRiga), Math.Abs(Shape.Row - PrimaRiga)).Sum(Function(r) Griglia.Rows(r).Height)
                e.Graphics.DrawImage(Miniature(Shape), x + CInt(Shape.OffsetX / 0.75), y + CInt(Shape.OffsetY / 0.75))
            Next
            e.Graphics.Restore(Stato)
        End Sub

        ''' <summary>The picture at its size on the sheet, or Nothing when the file cannot be read.</summary>
        Private Shared Function Miniatura(ByVal Shape As IShape) As Image
            Try
                Using ms As New IO.MemoryStream(IO.File.ReadAllBytes(Shape.FileName)), Originale As Image = Image.FromStream(ms)
                    Return New Bitmap(Originale, Math.Max(1, CInt(Shape.Width / 0.75)), Math.Max(1, CInt(Shape.Height / 0.75)))
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Private Sub btnSalva_Click(ByVal sender As Object, ByVal e As EventArgs)
            Using Dialogo As New SaveFileDialog With {.Filter = "Excel workbook (*.xlsx)|*.xlsx", .DefaultExt = "xlsx", .AddExtension = True, .FileName = "Export.xlsx"}
                If Dialogo.ShowDialog(Me) <> DialogResult.OK Then Return
                Try
                    Workbook.SaveAs(Dialogo.FileName)
                Catch ex As Exception
                    MessageBox.Show(Me, ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End Using
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                For Each Immagine In Miniature.Values.Where(Function(i) i IsNot Nothing)
                    Immagine.Dispose()
                Next
                If FontGrassetto IsNot Nothing Then FontGrassetto.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
