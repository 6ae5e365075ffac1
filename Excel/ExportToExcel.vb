' Builds a SpreadsheetGear workbook from a data grid, with one sheet row per grid row and one cell
' per exported column, and places photo thumbnails over image columns. Esporta drives the run:
' NuovoFoglio opens each sheet and writes its optional caption and header row, FormatText_New
' writes each cell according to the DataTable type of its column, and FormattaFoglio sizes the
' columns and rows of a finished sheet. nRiga and nColonna are the shared write cursor, while
' ColonneDaAdattare, FotoRowsList, HasFoto2 and ColImageWidth collect facts from the rows that
' FormattaFoglio later reads. FormattaFoglio must run on a sheet before Worksheet is replaced,
' which NuovoFoglio does itself for every sheet after the first.
Option Explicit On
Imports System.Drawing
Imports FunzioniComuni
Imports SpreadsheetGear

Partial Public Class ExportToExcel

#Region " EVENTI "
    ''' <summary>
    ''' Raised once by Esporta before any sheet is opened, carrying the row count of
    ''' GridToExport_New.
    ''' </summary>
    Public Event IniziaElaborazione(ByVal MaxRecord As Integer)
    ''' <summary>
    ''' Raised after each grid row has been written.
    ''' </summary>
    Public Event ContinuaElaborazione(ByVal ExecuteRecord As String)
    Public Event ElaborazioneTerminata()
#End Region
#Region " Dati in Ingresso "
    Public ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware

    ''' <summary>
    ''' Grid field whose value is reported per row through ContinuaElaborazione; when it is empty, a
    ''' row counter is reported instead.
    ''' </summary>
    Public Property FieldElaborazione As String = String.Empty
    ''' <summary>
    ''' When set, NuovoFoglio takes the starting row and the caption from this grid, and also the
    ''' header row unless the grid is in GroupBy view.
    ''' </summary>
    Public Property GridToExport As Configurazioni.MyDataGrid
    Public Property GridToExport_New As Configurazioni.MyDataGrid_New
    ''' <summary>
    ''' Folder of the photo thumbnails, with the closing backslash.
    ''' </summary>
    Public Property ImagePathDefault As String = String.Empty
#End Region
#Region " Dati Funzionali "
    ''' <summary>
    ''' Created once per instance; NuovoFoglio reuses the sheets it already holds before adding new
    ''' ones, and Esporta returns it.
    ''' </summary>
    Private ReadOnly Workbook As IWorkbook = Factory.GetWorkbook
    Private Worksheet As IWorksheet
    Private nWorksheets As Integer
    ''' <summary>
    ''' Zero-based write cursor: nRiga is the next sheet row, and nColonna counts only exported
    ''' columns, so hidden columns leave no gaps.
    ''' </summary>
    Private nRiga As Integer
    Private nColonna As Integer
    Private ReadOnly ColonneDaAdattare As New Specialized.StringCollection
    ''' <summary>
    ''' Set when a photo lands in column 1, so that FormattaFoglio widens that column instead of
    ''' deleting it. Not reset between sheets.
    ''' </summary>
    Private HasFoto2 As Boolean
    ''' <summary>
    ''' Sheet rows that FormattaFoglio merges across all used columns.
    ''' </summary>
    Private ReadOnly RigheGroupingHeader As New List(Of Integer)
    Private ReadOnly FunzioniFiles As New GestioneFiles
    ''' <summary>
    ''' Sheet rows holding a photo, each listed once; FormattaFoglio raises their height and then
    ''' clears the list.
    ''' </summary>
    Private ReadOnly FotoRowsList As New List(Of Integer)
    Private ReadOnly ExcelFunctions As New FunzioniExcel
    ''' <summary>
    ''' Size passed to ImageClass for each photo, and also the minimum height in points of every
    ''' photo row.
    ''' </summary>
    Private DimensioneImmagine As Integer = 250
    ''' <summary>
    ''' Widest photo seen so far, in column characters. FormattaFoglio applies it to column 0, and
    ''' also to column 1 when HasFoto2 is set.
    ''' </summary>
    Private ColImageWidth As Integer
#End Region

    ''' <summary>
    ''' Writes the rows of GridToExport_New under the headers of its visible columns and returns
    ''' the workbook. An image column gets the row's photo: the thumbnail in ImagePathDefault named
    ''' by the field without "_Image" (Foto_Image2 shows Foto2), apostrophes removed. A sheet holds
    ''' 65536 rows, as in .xls; the next row starts a new sheet with its headers.
    ''' </summary>
    Public Function Esporta() As IWorkbook
        RaiseEvent IniziaElaborazione(GridToExport_New.Rows.Count)
        ' Must run before the loop: it opens the first sheet, writes the headers and leaves nRiga
        ' on the first data row.
        NuovoFoglio()
        For Each Riga As Telerik.WinControls.UI.GridViewRowInfo In GridToExport_New.Rows
            ' The check runs before a row is written, so the full sheet is formatted inside
            ' NuovoFoglio before the next sheet takes its place.
            If nRiga > 65535 Then NuovoFoglio()
            nColonna = 0
            For Each col As Telerik.WinControls.UI.GridViewDataColumn In GridToExport_New.Columns
                ' Uses the same filter as IntestaColonna_New, so each value lands under its own
                ' header.
                If col.IsVisible AndAlso col.FieldName.Length > 0 Then
                    ' Writes the value first. For an image column, a value is written only if the
                    ' DataTable has a column with that exact field name.
                    FormatText_New(col, Riga.Cells(col.FieldName))
                    Dim Immagine As String = String.Empty
                    ' Immagine stays empty for non-image columns. A DBNull or Nothing cell
                    ' converts to an empty string, which leaves only the folder path.
                    If TypeOf col Is Telerik.WinControls.UI.GridViewImageColumn Then Immagine = ImagePathDefault & Convert.ToString(Riga.Cells(col.FieldName.Replace("_Image", String.Empty)).Value).Replace("'", String.Empty)
                    If FunzioniFiles.File.TestaEsistenza(Immagine) Then
                        Dim myImage As New FunzioniComuni.ImageClass(Immagine, DimensioneImmagine, Nothing)
                        ' The picture floats over the cell. Its top-left corner is the point
                        ' offset of column nColonna and row nRiga, and its size comes from
                        ' ImageClass.
                        Worksheet.Shapes.AddPicture(Immagine, Worksheet.WindowInfo.ColumnToPoints(nColonna), Worksheet.WindowInfo.RowToPoints(nRiga), myImage.Width, myImage.Height)
                        If Not FotoRowsList.Contains(nRiga) Then FotoRowsList.Add(nRiga)
                        ' FormattaFoglio takes the photos to be in columns 0 and 1. A column
                        ' character is 5.25 points wide.
                        If nColonna = 1 Then HasFoto2 = True
                        ' Example: a photo 200 points wide gives CInt(38.1) + 1 = 39 characters.
                        ColImageWidth = Math.Max(ColImageWidth, CInt(myImage.Width / 5.25) + 1)
                    End If
                    ' Advances only for exported columns, which keeps data aligned with the header
                    ' cells.
                    nColonna = nColonna + 1
                End If
            Next
            ' Advances once per grid row even when no cell was written, so within a sheet, sheet
            ' rows match grid rows one to one.
            nRiga = nRiga + 1
            ' Example: with FieldElaborazione empty, the third of ten rows reports "3 / 10",
            ' because Riga.Index is zero-based.
            RaiseEvent ContinuaElaborazione(If(FieldElaborazione.Length > 0, Convert.ToString(Riga.Cells(FieldElaborazione).Value), (Riga.Index + 1).ToString & " / " & GridToExport_New.Rows.Count.ToString))
        Next
        ' No NuovoFoglio call follows the last sheet, so that sheet is formatted here.
        FormattaFoglio()
        RaiseEvent ElaborazioneTerminata()
        Return Workbook
    End Function
    ''' <summary>
    ''' Finishes the current sheet and opens the next one, leaving the cursor on its first data row.
    ''' Sheets are named by their count: "1", "2" and so on.
    ''' </summary>
    Private Sub NuovoFoglio()
        If nWorksheets > 0 Then
            ' Runs while Worksheet still points to the outgoing sheet; ColonneDaAdattare is
            ' cleared only after this call.
            FormattaFoglio()
        End If

        nWorksheets += 1
        ' Worksheets is zero-based, so sheet n is Worksheets(n - 1). Sheets already in the new
        ' workbook are used before Add creates more.
        If nWorksheets > Workbook.Worksheets.Count Then
            Worksheet = Workbook.Worksheets.Add
        Else
            Worksheet = Workbook.Worksheets(nWorksheets - 1)
        End If
        Worksheet.Name = nWorksheets.ToString

        ' A C1 grid with more than one split leaves row 0 empty, and writing starts at row 1.
        If GridToExport IsNot Nothing AndAlso GridToExport.Splits.Count > 1 Then
            nRiga = 1
        Else
            nRiga = 0
        End If
        nColonna = 0
        ColonneDaAdattare.Clear()

        With Worksheet
            If GridToExport IsNot Nothing AndAlso GridToExport.Caption.Length > 0 Then
                Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.Format_Text)
                .Cells(nRiga, nColonna).Value = GridToExport.Caption
                Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.AlineamentoOrizzontale_Centrato)
                Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.Format_BordatoGrigio)
                Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.Font_Bold)
                ' Cells are zero-based but the A1 range is one-based, hence nRiga + 1. Example: a
                ' caption on row 0 with 5 grid columns merges StringaColonna(0)&"1" through
                ' StringaColonna(3)&"1", which is four columns.
                .Range(ExcelFunctions.StringaColonna(nColonna) & (nRiga + 1).ToString & ":" & ExcelFunctions.StringaColonna(nColonna + GridToExport.Columns.Count - 2) & (nRiga + 1).ToString).Merge()
                nRiga = nRiga + 1
            End If

            ' Headers come from the C1 grid when it is set and not in GroupBy view; otherwise they
            ' come from GridToExport_New, if it is set.
            If GridToExport IsNot Nothing AndAlso GridToExport.DataView <> C1.Win.C1TrueDBGrid.DataViewEnum.GroupBy Then
                For Each col As C1.Win.C1TrueDBGrid.C1DataColumn In GridToExport.Columns
                    Call IntestaColonna(col)
                Next
                ' Moves past the header row so that data starts beneath it.
                nRiga = nRiga + 1
            ElseIf GridToExport_New IsNot Nothing Then
                For Each col As Telerik.WinControls.UI.GridViewDataColumn In GridToExport_New.Columns
                    IntestaColonna_New(col)
                Next
                nRiga = nRiga + 1
            End If
        End With
    End Sub
    ''' <summary>
    ''' Writes one bold, centered, grey-bordered text header and advances nColonna. Columns that are
    ''' skipped do not advance it.
    ''' </summary>
    Private Sub IntestaColonna_New(ByVal GridColumn As Telerik.WinControls.UI.GridViewColumn)
        If GridColumn.IsVisible AndAlso GridColumn.FieldName.Length > 0 Then
            With Worksheet
                ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.Format_Text)
                .Cells(nRiga, nColonna).Value = GridColumn.HeaderText
                Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.AlineamentoOrizzontale_Centrato)
                Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.Format_BordatoGrigio)
                Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.Font_Bold)
                nColonna = nColonna + 1
            End With
        End If
    End Sub
    ''' <summary>
    ''' As IntestaColonna_New for the C1 grid: columns hidden in the first split and columns with
    ''' an empty DataField get no header.
    ''' </summary>
    Private Sub IntestaColonna(ByVal GridColumn As C1.Win.C1TrueDBGrid.C1DataColumn)
        If GridToExport.Splits(0).DisplayColumns(GridColumn).Visible AndAlso GridColumn.DataField.Length > 0 Then
            With Worksheet
                ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.Format_Text)
                .Cells(nRiga, nColonna).Value = GridColumn.Caption
                Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.AlineamentoOrizzontale_Centrato)
                Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.Format_BordatoGrigio)
                Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.Font_Bold)
                nColonna = nColonna + 1
            End With
        End If
    End Sub
    ''' <summary>
    ''' Writes the current C1 column value at the cursor, according to the type of the DataTable
    ''' behind the grid's DataView. With ValueItems.Translate on, numbers and dates write the
    ''' displayed Text, and horizontal alignment follows the style of the first split.
    ''' </summary>
    Private Sub FormatText(ByVal GridColumn As C1.Win.C1TrueDBGrid.C1DataColumn)
        Dim DT_Generico As DataTable = CType(GridToExport.DataSource, DataView).Table
        If DT_Generico.Columns.Contains(GridColumn.DataField) Then
            With Worksheet
                If DT_Generico.Columns(GridColumn.DataField).DataType Is GetType(String) Then
                    ' Cambio anche i Ritorni A Capo con \n
                    If GridColumn.Value.ToString.Contains(Environment.NewLine) Then
                        ' 32767 is the Excel limit on characters in a cell. Longer text is cut to
                        ' that length, trimmed, and has its line breaks converted.
                        If GridColumn.Value.ToString.Length > 32767 Then
                            'intercetto SpreadsheetGear.ApplicationException escape latin character(32)
                            .Cells(nRiga, nColonna).Value = GridColumn.Value.ToString.Substring(0, 32767).Trim.Replace(Environment.NewLine, Chr(10))
                        Else
                            .Cells(nRiga, nColonna).Value = GridColumn.Value.ToString.Replace(Environment.NewLine, Chr(10))
                        End If
                        Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.ACapoAutomatico)
                        If Not ColonneDaAdattare.Contains("@" & nColonna & "@") Then ColonneDaAdattare.Add("@" & nColonna & "@")
                    ElseIf GridColumn.Value.ToString.Length > 100 Then   ' Vado immediatamente a capo per le lunghe
                        If GridColumn.Value.ToString.Length > 32767 Then
                            'intercetto SpreadsheetGear.ApplicationException escape latin character(32)
                            .Cells(nRiga, nColonna).Value = GridColumn.Value.ToString.Substring(0, 32767).Trim.Replace(Environment.NewLine, Chr(10))
                        Else
                            .Cells(nRiga, nColonna).Value = GridColumn.Value.ToString
                        End If
                        Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.ACapoAutomatico)
                        If Not ColonneDaAdattare.Contains("@" & nColonna & "@") Then ColonneDaAdattare.Add("@" & nColonna & "@")
                    Else
                        Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.Format_Text)
                        .Cells(nRiga, nColonna).Value = GridColumn.Value
                    End If
                ElseIf DT_Generico.Columns(GridColumn.DataField).DataType Is GetType(Double) OrElse DT_Generico.Columns(GridColumn.DataField).DataType Is GetType(Integer) Then
                    If GridColumn.Value IsNot DBNull.Value Then
                        If GridColumn.ValueItems.Translate Then
                            .Cells(nRiga, nColonna).Value = GridColumn.Text
                        Else
                            .Cells(nRiga, nColonna).Value = GridColumn.Value
                        End If
                    End If
                ElseIf DT_Generico.Columns(GridColumn.DataField).DataType Is GetType(DateTime) Then
                    Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.Format_Text)
                    If GridColumn.Value IsNot DBNull.Value Then
                        If GridColumn.ValueItems.Translate Then
                            .Cells(nRiga, nColonna).Value = GridColumn.Text
                        Else
                            ' Written as short-date text in the current culture, after the
                            ' Format_Text format, so the cell holds a string rather than a date.
                            .Cells(nRiga, nColonna).Value = Convert.ToDateTime(GridColumn.Value.ToString).Date.ToString("d")
                        End If
                    End If
                ElseIf DT_Generico.Columns(GridColumn.DataField).DataType Is GetType(Boolean) Then
                    ' Example: True gives "X", while False or DBNull gives "-".
                    If GridColumn.Value Is DBNull.Value OrElse Not CBool(GridColumn.Value) Then
                        .Cells(nRiga, nColonna).Value = "-"
                    Else
                        .Cells(nRiga, nColonna).Value = "X"
                    End If
                End If
                ' verticale centrata
                Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.AlineamentoVerticale_Centrato)
                ' orizzontale come originale
                Select Case GridToExport.Splits(0).DisplayColumns(GridColumn).Style.HorizontalAlignment
                    Case C1.Win.C1TrueDBGrid.AlignHorzEnum.Near
                        Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.AlineamentoOrizzontale_Sinistra)
                    Case C1.Win.C1TrueDBGrid.AlignHorzEnum.Center
                        Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.AlineamentoOrizzontale_Centrato)
                    Case C1.Win.C1TrueDBGrid.AlignHorzEnum.Far
                        Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.AlineamentoOrizzontale_Destra)
                End Select

            End With
        End If
    End Sub
    ''' <summary>
    ''' Writes GridCell at the cursor according to the DataTable column type. Values of any type
    ''' other than String, Double, Integer, DateTime or Boolean write nothing but still get the
    ''' alignment.
    ''' </summary>
    Private Sub FormatText_New(ByVal GridColumn As Telerik.WinControls.UI.GridViewColumn, ByVal GridCell As Telerik.WinControls.UI.GridViewCellInfo)
        ' GridToExport_New.DataSource must be a DataView, or CType throws. A field missing from
        ' its table writes nothing and sets no format.
        Dim DT_Generico As DataTable = CType(GridToExport_New.DataSource, DataView).Table
        If DT_Generico.Columns.Contains(GridColumn.FieldName) Then
            With Worksheet
                If DT_Generico.Columns(GridColumn.FieldName).DataType Is GetType(String) Then
                    ' Cambio anche i Ritorni A Capo con \n
                    If GridCell.Value.ToString.Contains(Environment.NewLine) Then
                        If GridCell.Value.ToString.Length > 32767 Then
                            'intercetto SpreadsheetGear.ApplicationException escape latin character(32)
                            .Cells(nRiga, nColonna).Value = GridCell.Value.ToString.Substring(0, 32767).Trim.Replace(Environment.NewLine, Chr(10))
                        Else
                            .Cells(nRiga, nColonna).Value = GridCell.Value.ToString.Replace(Environment.NewLine, Chr(10))
                        End If
                        Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.ACapoAutomatico)
                        ' Records the column so that FormattaFoglio gives it the wrapped-column
                        ' width.
                        If Not ColonneDaAdattare.Contains("@" & nColonna & "@") Then ColonneDaAdattare.Add("@" & nColonna & "@")
                    ElseIf GridCell.Value.ToString.Length > 100 Then   ' Vado immediatamente a capo per le lunghe
                        If GridCell.Value.ToString.Length > 32767 Then
                            'intercetto SpreadsheetGear.ApplicationException escape latin character(32)
                            .Cells(nRiga, nColonna).Value = GridCell.Value.ToString.Substring(0, 32767).Trim.Replace(Environment.NewLine, Chr(10))
                        Else
                            .Cells(nRiga, nColonna).Value = GridCell.Value.ToString
                        End If
                        Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.ACapoAutomatico)
                        If Not ColonneDaAdattare.Contains("@" & nColonna & "@") Then ColonneDaAdattare.Add("@" & nColonna & "@")
                    Else
                        Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.Format_Text)
                        .Cells(nRiga, nColonna).Value = GridCell.Value
                    End If
                ElseIf DT_Generico.Columns(GridColumn.FieldName).DataType Is GetType(Double) OrElse DT_Generico.Columns(GridColumn.FieldName).DataType Is GetType(Integer) Then
                    ' DBNull leaves the cell empty; otherwise the raw number is stored, so Excel
                    ' can calculate with it.
                    If GridCell.Value IsNot DBNull.Value Then
                        .Cells(nRiga, nColonna).Value = GridCell.Value
                    End If
                ElseIf DT_Generico.Columns(GridColumn.FieldName).DataType Is GetType(DateTime) Then
                    ' The text format is applied before the value, so the date string is not
                    ' reinterpreted.
                    Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.Format_Text)
                    If GridCell.Value IsNot DBNull.Value Then
                        .Cells(nRiga, nColonna).Value = Convert.ToDateTime(GridCell.Value.ToString).Date.ToString("d")
                    End If
                ElseIf DT_Generico.Columns(GridColumn.FieldName).DataType Is GetType(Boolean) Then
                    If GridCell.Value Is DBNull.Value OrElse Not CBool(GridCell.Value) Then
                        .Cells(nRiga, nColonna).Value = "-"
                    Else
                        .Cells(nRiga, nColonna).Value = "X"
                    End If
                End If
                ' verticale centrata
                Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.AlineamentoVerticale_Centrato)
                ' orizzontale come originale
                Select Case GridColumn.TextAlignment
                    ' Only the horizontal part of TextAlignment counts, since the vertical
                    ' alignment is always centered above. An unlisted value adds no horizontal
                    ' format.
                    Case ContentAlignment.BottomLeft, ContentAlignment.MiddleLeft, ContentAlignment.TopLeft
                        Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.AlineamentoOrizzontale_Sinistra)
                    Case ContentAlignment.BottomCenter, ContentAlignment.MiddleCenter, ContentAlignment.TopCenter
                        Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.AlineamentoOrizzontale_Centrato)
                    Case ContentAlignment.BottomRight, ContentAlignment.MiddleRight, ContentAlignment.TopRight
                        Call ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), ExcelEnum.tFormat.AlineamentoOrizzontale_Destra)
                End Select

            End With
        End If
    End Sub
    ''' <summary>
    ''' Finishes the current sheet: it merges grouping rows, autofits, widens wrapped columns and
    ''' sizes photo rows and columns. It relies on nRiga, ColonneDaAdattare and FotoRowsList as the
    ''' sheet's rows left them.
    ''' </summary>
    Private Sub FormattaFoglio()
        With Worksheet
            ' merge delle righe di raggruppamento su tutte le colonne usate
            For Each Riga As Integer In RigheGroupingHeader
                ' Merges from column 0 through the used range's column count minus one.
                .Cells(Riga, 0, Riga, .UsedRange.Columns.Count - 1).MergeCells = True
            Next

            ' autofit di tutte le colonne
            .UsedRange.Columns.AutoFit()
            ' applica autofit particolare alle colonne a capo automatico
            If ColonneDaAdattare.Count > 0 Then
                For i As Integer = 1 To nRiga
                    Dim sEnum As Specialized.StringEnumerator = ColonneDaAdattare.GetEnumerator
                    While sEnum.MoveNext
                        Dim strColonnaDaAdattare As String = sEnum.Current
                        ' Example: "@12@" gives Substring(1, 2) = "12", which is column 12.
                        Dim ColToAdapt As Integer = Integer.Parse(strColonnaDaAdattare.Substring(1, strColonnaDaAdattare.Length - 2))
                        ' The width of 80 overrides the autofit above, and the row autofit below
                        ' then grows heights to fit the wrapped text.
                        .Cells(0, ColToAdapt).EntireColumn.ColumnWidth = 80
                    End While
                Next
                ' in caso uso anche un autofit di riga
                .UsedRange.Rows.AutoFit()
            End If

            ' FORMATTAZIONE finale delle RIGHE FOTO
            For Each FotoRow As Integer In FotoRowsList
                ' Lifts the row to DimensioneImmagine points so the photo fits, and never lowers a
                ' row that is already taller.
                If .Range(FotoRow, 0).Rows.RowHeight < DimensioneImmagine Then .Range(FotoRow, 0).Rows.RowHeight = DimensioneImmagine
                If HasFoto2 AndAlso .Range(FotoRow, 1).Rows.RowHeight < DimensioneImmagine Then .Range(FotoRow, 1).Rows.RowHeight = DimensioneImmagine
            Next
            If FotoRowsList.Count > 0 Then
                ' Column 0 takes the width of the widest photo.
                .Cells(0, 0).ColumnWidth = ColImageWidth  ' slargo la col delle foto
                If HasFoto2 Then
                    .Cells(0, 1).ColumnWidth = ColImageWidth
                Else
                    ' With no photo in column 1, the whole column is removed, and every column to
                    ' its right shifts left by one.
                    .Cells(0, 1).EntireColumn.Delete()
                End If

            End If
            ' Cleared so the next sheet starts with no photo rows; HasFoto2 and ColImageWidth keep
            ' their values.
            FotoRowsList.Clear()
        End With
    End Sub

End Class
