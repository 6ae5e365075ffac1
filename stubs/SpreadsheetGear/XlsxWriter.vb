' Part of the SpreadsheetGear stand-in (SpreadsheetGear is not served by any registry): writes the
' in-memory workbook as .xlsx with NPOI.
Imports NPOI.XSSF.UserModel
Imports SS = NPOI.SS.UserModel

Namespace SpreadsheetGear

    Friend Module XlsxWriter

        Private Const EmuPerPoint As Integer = 12700

        Friend Sub Save(ByVal Book As IWorkbook, ByVal FileName As String)
            Dim wb As New XSSFWorkbook
            Dim Stili As New Dictionary(Of String, SS.ICellStyle)
            Dim Immagini As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

            For Each ws As IWorksheet In Book.Worksheets
                Dim sh As SS.ISheet = wb.CreateSheet(ws.Name)

                ' Every column up to the last one used gets an explicit width, so Excel draws
                ' them as WindowInfo measures them.
                Dim UltimaColonna As Integer = ws.CellMap.Keys.Select(Function(k) IWorksheet.ColumnOf(k)).
                    Concat(ws.ColumnWidths.Keys).Concat(ws.Shapes.List.Select(Function(s) s.Column + 1)).DefaultIfEmpty(0).Max
                For c As Integer = 0 To UltimaColonna
                    Dim Larghezza As Double = ws.GetColumnWidth(c)
                    sh.SetColumnWidth(c, CInt(If(Larghezza <= 0, 0, Math.Min(255, (Larghezza * 7 + 5) / 7)) * 256))
                    If Larghezza <= 0 Then sh.SetColumnHidden(c, True)
                Next
                For Each kv In ws.RowHeights
                    Riga(sh, kv.Key).HeightInPoints = CSng(kv.Value)
                Next

                For Each kv In ws.CellMap
                    Dim Cella As SS.ICell = Riga(sh, IWorksheet.RowOf(kv.Key)).CreateCell(IWorksheet.ColumnOf(kv.Key))
                    Dim Dato As CellData = kv.Value
                    Dim Formato As String = Dato.NumberFormat
                    Select Case True
                        Case Dato.Value Is Nothing, Dato.Value Is DBNull.Value
                        Case TypeOf Dato.Value Is String, TypeOf Dato.Value Is Char
                            Dim Testo As String = Dato.Value.ToString
                            Cella.SetCellValue(If(Testo.Length > 32767, Testo.Substring(0, 32767), Testo))
                        Case TypeOf Dato.Value Is Boolean
                            Cella.SetCellValue(CBool(Dato.Value))
                        Case TypeOf Dato.Value Is Date
                            Cella.SetCellValue(CDate(Dato.Value))
                            If Formato.Length = 0 OrElse Formato = "@" Then Formato = "dd/mm/yyyy"
                        Case IsNumeric(Dato.Value)
                            Cella.SetCellValue(CDbl(Dato.Value))
                        Case Else
                            Cella.SetCellValue(Dato.Value.ToString)
                    End Select
                    Cella.CellStyle = Stile(wb, Stili, Dato, Formato)
                Next

                For Each m As Rectangle In ws.Merges
                    sh.AddMergedRegion(New NPOI.SS.Util.CellRangeAddress(m.Y, m.Bottom - 1, m.X, m.Right - 1))
                Next
                ' NPOI's break sits below the row it names.
                For Each r As Integer In ws.PageBreaks.Where(Function(b) b > 0)
                    sh.SetRowBreak(r - 1)
                Next

                If ws.Shapes.Count > 0 Then
                    Dim Disegno As SS.IDrawing = sh.CreateDrawingPatriarch
                    For Each Shape As IShape In ws.Shapes.List
                        If Not Immagini.ContainsKey(Shape.FileName) Then Immagini(Shape.FileName) = AggiungiImmagine(wb, Shape.FileName)
                        ' The far corner is found by walking the columns and rows from the anchor.
                        Dim Col2 As Integer = Shape.Column, Dx2 As Double = Shape.OffsetX + Shape.Width
                        Do While Dx2 > IWorksheet.WidthToPoints(ws.GetColumnWidth(Col2)) AndAlso Col2 < IWorksheet.MaxColumn
                            Dx2 -= IWorksheet.WidthToPoints(ws.GetColumnWidth(Col2))
                            Col2 += 1
                        Loop
                        Dim Row2 As Integer = Shape.Row, Dy2 As Double = Shape.OffsetY + Shape.Height
                        Do While Dy2 > ws.GetRowHeight(Row2) AndAlso Row2 < IWorksheet.MaxRow
                            Dy2 -= ws.GetRowHeight(Row2)
                            Row2 += 1
                        Loop
                        Dim Ancora As New XSSFClientAnchor(CInt(Shape.OffsetX * EmuPerPoint), CInt(Shape.OffsetY * EmuPerPoint), CInt(Dx2 * EmuPerPoint), CInt(Dy2 * EmuPerPoint), Shape.Column, Shape.Row, Col2, Row2)
                        Ancora.AnchorType = SS.AnchorType.MoveDontResize
                        Disegno.CreatePicture(Ancora, Immagini(Shape.FileName))
                    Next
                End If
            Next

            Using Flusso As New IO.FileStream(FileName, IO.FileMode.Create, IO.FileAccess.Write)
                wb.Write(Flusso)
            End Using
        End Sub

        Private Function Riga(ByVal sh As SS.ISheet, ByVal Indice As Integer) As SS.IRow
            Return If(sh.GetRow(Indice), sh.CreateRow(Indice))
        End Function

        ''' <summary>One NPOI style for each distinct format (a workbook holds at most 64000).</summary>
        Private Function Stile(ByVal wb As XSSFWorkbook, ByVal Stili As Dictionary(Of String, SS.ICellStyle), ByVal Dato As CellData, ByVal Formato As String) As SS.ICellStyle
            Dim Chiave As String = String.Join("|", Dato.Bold, Dato.WrapText, Dato.HorizontalAlignment, Dato.VerticalAlignment, Dato.Border, Dato.BorderColor.ToArgb, Formato, Dato.IndentLevel)
            Dim Risultato As SS.ICellStyle = Nothing
            If Stili.TryGetValue(Chiave, Risultato) Then Return Risultato

            Dim s As XSSFCellStyle = CType(wb.CreateCellStyle, XSSFCellStyle)
            If Dato.Bold Then
                Dim Carattere As SS.IFont = wb.CreateFont
                Carattere.IsBold = True
                s.SetFont(Carattere)
            End If
            s.WrapText = Dato.WrapText
            s.Alignment = CType([Enum].Parse(GetType(SS.HorizontalAlignment), Dato.HorizontalAlignment.ToString), SS.HorizontalAlignment)
            s.VerticalAlignment = CType([Enum].Parse(GetType(SS.VerticalAlignment), Dato.VerticalAlignment.ToString), SS.VerticalAlignment)
            ' Only a Continuous border is written, and always as thin lines on all four sides in
            ' one colour; any other Border value writes no border, unlike SpreadsheetGear, which
            ' saves each edge with its own style and weight.
            If Dato.Border = LineStyle.Continuous Then
                s.BorderTop = SS.BorderStyle.Thin : s.BorderBottom = SS.BorderStyle.Thin
                s.BorderLeft = SS.BorderStyle.Thin : s.BorderRight = SS.BorderStyle.Thin
                If Not Dato.BorderColor.IsEmpty Then
                    Dim Rgb As Byte() = {Dato.BorderColor.R, Dato.BorderColor.G, Dato.BorderColor.B}
                    s.SetTopBorderColor(New XSSFColor(Rgb)) : s.SetBottomBorderColor(New XSSFColor(Rgb))
                    s.SetLeftBorderColor(New XSSFColor(Rgb)) : s.SetRightBorderColor(New XSSFColor(Rgb))
                End If
            End If
            If Formato.Length > 0 Then s.DataFormat = wb.CreateDataFormat.GetFormat(Formato)
            s.Indention = CShort(Dato.IndentLevel)
            Stili(Chiave) = s
            Return s
        End Function

        ''' <summary>JPEG and PNG files go in as they are; other images are converted to PNG.</summary>
        Private Function AggiungiImmagine(ByVal wb As XSSFWorkbook, ByVal FileName As String) As Integer
            Dim Dati As Byte() = IO.File.ReadAllBytes(FileName)
            If Dati.Length > 3 AndAlso Dati(0) = &HFF AndAlso Dati(1) = &HD8 Then Return wb.AddPicture(Dati, SS.PictureType.JPEG)
            If Dati.Length > 8 AndAlso Dati(0) = &H89 AndAlso Dati(1) = &H50 AndAlso Dati(2) = &H4E AndAlso Dati(3) = &H47 Then Return wb.AddPicture(Dati, SS.PictureType.PNG)
            Using ms As New IO.MemoryStream(Dati), Originale As Image = Image.FromStream(ms), Png As New IO.MemoryStream
                Originale.Save(Png, Imaging.ImageFormat.Png)
                Return wb.AddPicture(Png.ToArray, SS.PictureType.PNG)
            End Using
        End Function

    End Module

End Namespace
