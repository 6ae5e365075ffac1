''' <summary>
''' Lays out the rows of a DataView of catalog items on SpreadsheetGear worksheets, one item block
''' after another, then hands the workbook to the Excel helper for display. EsportaCollezione drives
''' the work: for each item it places up to two main photos plus any extra photos from the archive
''' table, writes each exported field as a title/value pair on its own row, then appends any
''' per-item XML tables found under the collection's Tabelle folder. NewRow advances the shared row
''' cursor; once the cursor passes the sheet's row limit, NewRow calls NuovoFoglio, which trims the
''' half-written item from the old sheet, formats that sheet with FormattaFoglio and starts a fresh
''' one, where the item is rewritten whole. The configuration, title, table, field and item members
''' must be set before EsportaCollezione runs, and a private event counts each finished item and
''' raises ContinuaElaborazione while items remain.
''' </summary>
Public Class clsExport
    ''' <summary>
    ''' Raised once per completed item; the handler at the end of the class counts it.
    ''' </summary>
    Private Event ThreadTerminato()
    ''' <summary>
    ''' Raised once, after the last sheet has been formatted and the workbook shown.
    ''' </summary>
    Public Event ElaborazioneTerminata()
    ''' <summary>
    ''' Raised after a completed item while fewer items than dvArticoli.Count have been counted.
    ''' </summary>
    Public Event ContinuaElaborazione()

#Region " Variabili Pubbliche "
    ''' <summary>
    ''' Supplies PercorsoFilesDB and the CurrentOptions switches read throughout the export.
    ''' </summary>
    Public Property ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware
    Public Property GestioneArchivi As Configurazioni.Archivi
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
    Public collTitoli As Dictionary(Of String, String)
    ''' <summary>
    ''' Table names, visited in this order; each builds a file name of the form name_C plus the
    ''' trimmed item code plus .xml under the collection's Tabelle folder.
    ''' </summary>
    Public collTabelle As Specialized.StringCollection
    ''' <summary>
    ''' Sort expressions matched to collTabelle by index; Nothing, for the whole collection or for
    ''' one entry, keeps the file's row order.
    ''' </summary>
    Public collSort_Tabelle As Specialized.StringCollection
    ''' <summary>
    ''' Items to export, in view order; rows must carry Codice and, with photos, Foto and Foto2,
    ''' plus Foto_Path and Foto_Path2 when each item has its own path. Null field values are
    ''' overwritten in the underlying rows during export.
    ''' </summary>
    Public dvArticoli As DataView
    Public Catalogo As Configurazioni.CatalogoClass
    ''' <summary>
    ''' Field definitions visited in list order; each Codice is looked up as a column named "C"
    ''' followed by it.
    ''' </summary>
    Public CatalogoStruttura As List(Of Configurazioni.CampoClass)
    ''' <summary>
    ''' Items completed so far, compared with dvArticoli.Count by the ThreadTerminato handler.
    ''' </summary>
    Private NumeroRigheEsportate As Long
#End Region

#Region " Variabili per Esportazione su Excel "
    'Variabili per Esportazione su Excel
    Private UsedColumnsInTable As Integer
    ''' <summary>
    ''' Reused for every table XML file; its tables are cleared before each read.
    ''' </summary>
    Private ReadOnly dsTabella As New DataSet
    Private dtTabella As DataTable
    Private dvTabella As DataView
    ''' <summary>
    ''' One workbook created with the instance; every sheet of the export goes into it.
    ''' </summary>
    Private ReadOnly Workbook As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook
    Private Worksheet As SpreadsheetGear.IWorksheet
    ''' <summary>
    ''' Sheets started so far; also the number used as each new sheet's name.
    ''' </summary>
    Private nWorksheets As Integer
    ''' <summary>
    ''' Starts as a base size and is rescaled in EsportaCollezione by the cell height/width ratio
    ''' and the configured percentage; it is also the minimum height the rows of an item with photos
    ''' must reach.
    ''' </summary>
    Private DimensioneImmagine As Integer = 450
    ''' <summary>
    ''' Row cursor shared by EsportaCollezione, NewRow and NuovoFoglio.
    ''' </summary>
    Private nRiga As Integer
    ''' <summary>
    ''' First row of the item being written; NuovoFoglio deletes from the limit back to here when
    ''' the item overflows the sheet.
    ''' </summary>
    Private nRigaOld As Integer
    Private nColonna As Integer
    ''' <summary>
    ''' Column offset of the text block; with photos the titles go one column further right, and
    ''' values always sit one column right of their title.
    ''' </summary>
    Private FirstColText As Integer
    Private FirstColImage As Integer
    ''' <summary>
    ''' Shape index of the current item's first photo, so NuovoFoglio can remove that item's photos.
    ''' </summary>
    Private nLastImmagine As Integer
    ''' <summary>
    ''' Highest row index written; NewRow moves to a new sheet once the cursor passes it, so rows 0
    ''' to 65535 are used.
    ''' </summary>
    Private ReadOnly excelWorksheetMAXRows As Integer = 65535
    ''' <summary>
    ''' Index in dvArticoli of the next item to write; advanced only once an item is complete.
    ''' </summary>
    Private iArticolo As Integer
    ''' <summary>
    ''' Set by NewRow when a sheet change interrupts an item; cleared at the end of each pass over
    ''' an item.
    ''' </summary>
    Private RipetiArticolo As Boolean
    ''' <summary>
    ''' Shapes added on the current sheet, used as shape indexes; reset to 0 with each new sheet.
    ''' </summary>
    Private nImmagine As Integer
    ''' <summary>
    ''' Largest count of extra photos of any item on the current sheet; FormattaFoglio uses it to
    ''' size and trim image columns.
    ''' </summary>
    Private nImmaginiMAX As Integer
    ''' <summary>
    ''' Items written since the last manual page break.
    ''' </summary>
    Private nArticoliSuPagina As Integer
#End Region

#Region " Variabili per esportazione nel formato adatto per l'importazione "
    'Variabili per esportazione nel formato adatto per l'importazione
    Public Property CampiToExport As New List(Of String)
#End Region


    ''' <summary>
    ''' Helper that applies the named cell formats and shows the finished workbook.
    ''' </summary>
    Private ReadOnly ExcelFunctions As New Excel.FunzioniExcel
    'Esportazione della collezione su Excel
    Public Sub EsportaCollezione()
        Dim dRowsCatalogo As DataRow
        Dim nColonne As Integer
        Dim dcCatalogo As DataColumn
        Dim dcTabella As DataColumn
        Dim nColonne_DataTable As Integer
        Dim ws As SpreadsheetGear.IWorksheet
        Dim Percorso As String
        Dim i As Integer
        Dim imageX As Double
        Dim imageY As Double
        Dim myImage As FunzioniComuni.ImageClass
        Dim ex As Exception
        Dim dRowsFoto As DataRow
        Dim Immagine As String
        Dim imageStringX As Double
        Dim imageStringY As Double
        Dim myImageString As FunzioniComuni.ImageClass
        Dim exString As Exception
        Dim cCampo As Configurazioni.CampoClass
        Dim DataTemp As Date
        Dim nImmagini As Integer

        Dim nCol As Integer

        ' Creates the first sheet; with no rows or shapes counted yet it neither trims nor formats
        ' anything.
        NuovoFoglio()

        'Calcolo delle dimensioni delle immagini
        If GestioneFoto = True Then
            ' Scales the base size by the height/width ratio of one cell before the configured
            ' percentage is applied on the next line.
            DimensioneImmagine = DimensioneImmagine * Worksheet.Cells(1, 50).Height / Worksheet.Cells(1, 50).Width
            DimensioneImmagine = DimensioneImmagine * ConfigurazioniSoftware.CurrentOptions.ImmagineDimensionePerc / 100
            ' With the image on the right, text starts in column 0 and photos in column 2.
            ' Otherwise photos start in column 0 and text far right in column 201; FormattaFoglio
            ' later deletes the empty columns between them, bringing the text next to the photos.
            If ConfigurazioniSoftware.CurrentOptions.HasImmagineDestra = True Then
                FirstColText = 0
                FirstColImage = 2
            Else
                FirstColText = 201
                FirstColImage = 0
                Worksheet.Cells(0, FirstColText + 1).ColumnWidth = 80
            End If
        Else
            FirstColText = 0
        End If

        ' Re-enters the item loop from iArticolo after the Exit For in the image-sizing step, and
        ' ends once every item has been completed; an empty view goes straight to formatting and
        ' showing.
        Do While iArticolo <> dvArticoli.Count
            ' Before each sheet-change exit nArticolo is lowered by one, so Next brings it back to
            ' the same item, which is rewritten from its start on the new sheet.
            For nArticolo As Integer = iArticolo To dvArticoli.Count - 1
                dRowsCatalogo = dvArticoli.Item(nArticolo).Row
                'Salvataggio dell'ultima immagine inserita
                nLastImmagine = nImmagine
                'Codice già presente in precedenza
                ws = Worksheet
                If RipetiArticolo = False Then

                    If GestioneFoto = True Then
                        'Inserimento Foto
                        nColonna = FirstColImage
                        ' Default folder for both photos; with per-item paths a non-null Foto_Path
                        ' value replaces it, and that folder carries over to the second photo when
                        ' Foto_Path2 is null, and to the extra photos.
                        Percorso = ConfigurazioniSoftware.PercorsoFilesDB & Collezione & "\Foto\"
                        ' Photo 1 reads Foto_Path and Foto, photo 2 reads Foto_Path2 and Foto2.
                        For nImmagini = 1 To 2
                            Immagine = "Foto_Path"
                            If nImmagini = 2 Then
                                Immagine += "2"
                            End If
                            If ConfigurazioniSoftware.CurrentOptions.HasDifferentPathForEachItem = True Then
                                If dRowsCatalogo(Immagine) IsNot DBNull.Value Then
                                    ' Forward slashes become backslashes so the stored path joins
                                    ' the file name.
                                    Percorso = dRowsCatalogo(Immagine).ToString.Replace("/", "\")
                                End If
                            End If
                            ' Guarantees a separator before the file name is appended.
                            If Percorso.EndsWith("\") = False Then
                                Percorso += "\"
                            End If
                            Select Case nImmagini
                                Case 1
                                    Immagine = Percorso & dRowsCatalogo.Item("Foto").ToString
                                Case 2
                                    Immagine = Percorso & dRowsCatalogo.Item("Foto2").ToString
                            End Select
                            ' A missing file takes no column; a failed insert is ignored but still
                            ' takes its column.
                            If FunzioniFiles.File.TestaEsistenza(Immagine) = True Then
                                Try
                                    'Inserimento Foto nel foglio Excel
                                    With Worksheet.WindowInfo
                                        ' The picture's top-left corner is the current cell's
                                        ' position in points; ImageClass supplies the width and
                                        ' height for the configured size.
                                        imageX = .ColumnToPoints(nColonna)
                                        imageY = .RowToPoints(nRiga)
                                        myImage = New FunzioniComuni.ImageClass(Immagine, DimensioneImmagine, Nothing)
                                        ws.Shapes.AddPicture(Immagine, imageX, imageY, myImage.Width, myImage.Height)
                                    End With
                                    ' Counts shapes on this sheet; NuovoFoglio deletes shapes by
                                    ' these indexes.
                                    nImmagine += 1
                                    GC.Collect()
                                    GC.WaitForPendingFinalizers()
                                Catch ex
                                End Try
                                nColonna += 1
                            End If
                        Next nImmagini

                        'Inserimento Ulteriori Foto su RIGHE SEPARATE
                        nCol = 0
                        ' Loads the archive's extra photo rows for this item's code into
                        ' GestioneArchivi.dtFoto.
                        GestioneArchivi.FotoLoadTable(Collezione, dRowsCatalogo("Codice").ToString)
                        For Each dRowsFoto In GestioneArchivi.dtFoto.Rows
                            ' Uses the folder left in Percorso by the main-photo loop.
                            Immagine = Percorso & dRowsFoto.Item("Nome").ToString
                            If FunzioniFiles.File.TestaEsistenza(Immagine) = True Then
                                Try
                                    'Inserimento Foto nel foglio Excel
                                    With Worksheet.WindowInfo
                                        ' Extra photos go on the same row as the main photos, in
                                        ' the columns after them.
                                        imageStringX = .ColumnToPoints(nColonna + nCol)
                                        imageStringY = .RowToPoints(nRiga)
                                        myImageString = New FunzioniComuni.ImageClass(Immagine, DimensioneImmagine, Nothing)
                                        ws.Shapes.AddPicture(Immagine, imageStringX, imageStringY, myImageString.Width, myImageString.Height)
                                    End With
                                    nImmagine += 1
                                    GC.Collect()
                                    GC.WaitForPendingFinalizers()
                                Catch exString
                                End Try
                                nCol += 1
                            End If
                        Next dRowsFoto
                        ' Only extra photos are counted here, not the two main ones.
                        If nCol > nImmaginiMAX Then nImmaginiMAX = nCol
                    End If

                    'Inserimento Cataloghi
                    nColonna = FirstColText
                    If GestioneFoto = True Then
                        nColonna += 1
                    End If
                    ' Each written field takes its own row: title, value, then NewRow.
                    For Each cCampo In CatalogoStruttura

                        ' Fields without a matching column, or whose column has another data type,
                        ' write nothing.
                        If dvArticoli.Table.Columns.Contains("C" & cCampo.Codice) = True Then
                            dcCatalogo = dvArticoli.Table.Columns("C" & cCampo.Codice)
                            If dcCatalogo.DataType Is GetType(String) Then
                                ' Skips photo-named columns, columns without a title or not
                                ' selected and, when blank fields are not wanted, null or empty
                                ' values.
                                If dcCatalogo.ToString.ToUpper = "FOTO" OrElse collTitoli.ContainsKey(dcCatalogo.ToString) = False OrElse CampiToExport.Contains(dcCatalogo.ToString) = False OrElse (ConfigurazioniSoftware.CurrentOptions.HasBlankFields = False AndAlso (dRowsCatalogo.Item(dcCatalogo.ToString) Is DBNull.Value OrElse dRowsCatalogo.Item(dcCatalogo.ToString).ToString.Length <= 0)) Then GoTo ContenutoCellaSuccessiva
                                ' Writes the empty string back into the row so the reads below
                                ' return text.
                                If dRowsCatalogo.Item(dcCatalogo.ToString) Is DBNull.Value Then dRowsCatalogo.Item(dcCatalogo.ToString) = String.Empty
                                'Inserimento Titolo
                                ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Campo)
                                ws.Cells(nRiga, nColonna).Value = collTitoli(dcCatalogo.ToString)

                                'Inserimento contenuto
                                ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Autofit)
                                ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Scadenza)
                                nColonna += 1
                                ' Text with line breaks gets the Memo format; CRLF pairs become
                                ' LF, the in-cell line break, and text over 32767 characters, the
                                ' cell text limit, is cut and trimmed.
                                If dRowsCatalogo.Item(dcCatalogo.ToString).ToString.Contains(Environment.NewLine) = True Then
                                    ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Memo)
                                    If dRowsCatalogo.Item(dcCatalogo.ToString).ToString.Length > 32767 Then
                                        ws.Cells(nRiga, nColonna).Value = dRowsCatalogo.Item(dcCatalogo.ToString).ToString.Substring(0, 32767).Trim.Replace(Environment.NewLine, Chr(10))
                                    Else
                                        ws.Cells(nRiga, nColonna).Value = dRowsCatalogo.Item(dcCatalogo.ToString).ToString.Replace(Environment.NewLine, Chr(10))
                                    End If
                                Else
                                    ' Single-line text over 100 characters also gets the Memo
                                    ' format; up to 100 characters gets the plain field format.
                                    If dRowsCatalogo.Item(dcCatalogo.ToString).ToString.Length > 100 Then
                                        ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Memo)
                                        If dRowsCatalogo.Item(dcCatalogo.ToString).ToString.Length > 32767 Then
                                            ws.Cells(nRiga, nColonna).Value = dRowsCatalogo.Item(dcCatalogo.ToString).ToString.Substring(0, 32767).Trim.Replace(Environment.NewLine, Chr(10))
                                        Else
                                            ws.Cells(nRiga, nColonna).Value = dRowsCatalogo.Item(dcCatalogo.ToString).ToString
                                        End If
                                    Else
                                        ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Campo)
                                        ws.Cells(nRiga, nColonna).Value = dRowsCatalogo.Item(dcCatalogo.ToString).ToString
                                    End If
                                End If
                                ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Autofit)
                                ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Wrap)
                                ' Returns to the title column for the next field's row.
                                nColonna -= 1

                                'Immagine gia riportata, passo all'articolo successivo
                                If NewRow() = True Then
                                    nArticolo -= 1
                                    Exit For
                                End If
                            ElseIf dcCatalogo.DataType Is GetType(Double) Then
                                ' Number columns are skipped when named CODICE or not selected in
                                ' CampiToExport.
                                If dcCatalogo.ToString.ToUpper = "CODICE" OrElse CampiToExport.Contains(dcCatalogo.ToString) = False Then GoTo ContenutoCellaSuccessiva
                                If ConfigurazioniSoftware.CurrentOptions.HasBlankFields = True OrElse dRowsCatalogo.Item(dcCatalogo.ToString) IsNot DBNull.Value Then
                                    ' With blank fields wanted, a null number is stored as 0 and
                                    ' written as "0".
                                    If dRowsCatalogo.Item(dcCatalogo.ToString) Is DBNull.Value Then dRowsCatalogo.Item(dcCatalogo.ToString) = 0
                                    ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Campo)
                                    ws.Cells(nRiga, nColonna).Value = collTitoli(dcCatalogo.ToString)
                                    ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Scadenza)
                                    nColonna += 1
                                    ws.Cells(nRiga, nColonna).Value = dRowsCatalogo.Item(dcCatalogo.ToString).ToString
                                    ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Wrap)
                                    nColonna -= 1
                                    'Immagine gia riportata, passo all'articolo successivo
                                    If NewRow() = True Then
                                        nArticolo -= 1
                                        Exit For
                                    End If
                                End If
                            ElseIf dcCatalogo.DataType Is GetType(DateTime) Then
                                ' Only a field in CampiToExport is written; with HasBlankFields True
                                ' also when it is empty.
                                If CampiToExport.Contains(dcCatalogo.ToString) = True AndAlso (ConfigurazioniSoftware.CurrentOptions.HasBlankFields = True OrElse dRowsCatalogo.Item(dcCatalogo.ToString) IsNot DBNull.Value) Then
                                    ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Campo)
                                    ws.Cells(nRiga, nColonna).Value = collTitoli.Item(dcCatalogo.ToString)
                                    ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Scadenza)
                                    nColonna += 1
                                    If dRowsCatalogo.Item(dcCatalogo.ToString) IsNot DBNull.Value Then
                                        ' Shows only the date part, in the current culture's short
                                        ' date format; a null date leaves the value cell empty.
                                        DataTemp = Convert.ToDateTime(dRowsCatalogo.Item(dcCatalogo.ToString).ToString)
                                        DataTemp = DataTemp.Date
                                        ws.Cells(nRiga, nColonna).Value = DataTemp.ToShortDateString
                                    End If
                                    ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Wrap)
                                    nColonna -= 1
                                    'Immagine gia riportata, passo all'articolo successivo
                                    If NewRow() = True Then
                                        nArticolo -= 1
                                        Exit For
                                    End If
                                End If
                            ElseIf dcCatalogo.DataType Is GetType(Boolean) Then
                                If CampiToExport.Contains(dcCatalogo.ToString) = True AndAlso (ConfigurazioniSoftware.CurrentOptions.HasBlankFields = True OrElse dRowsCatalogo.Item(dcCatalogo.ToString) IsNot DBNull.Value) Then
                                    ' A null flag is stored as False and shows as "-"; True shows
                                    ' as "X".
                                    If dRowsCatalogo.Item(dcCatalogo.ToString) Is DBNull.Value Then dRowsCatalogo.Item(dcCatalogo.ToString) = False
                                    ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Campo)
                                    ws.Cells(nRiga, nColonna).Value = collTitoli.Item(dcCatalogo.ToString)
                                    ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Scadenza)
                                    nColonna += 1
                                    If CBool(dRowsCatalogo.Item(dcCatalogo.ToString)) Then
                                        ws.Cells(nRiga, nColonna).Value = "X"
                                    Else
                                        ws.Cells(nRiga, nColonna).Value = "-"
                                    End If
                                    ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Wrap)
                                    nColonna -= 1
                                    If NewRow() = True Then
                                        nArticolo -= 1
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
' GoTo target for skipped fields; execution continues with the next field.
ContenutoCellaSuccessiva:
                    Next
                End If
                ' Tables always start in column 0, whatever the text column is.
                nColonna = 0
                'Inserimento tabelle fotografiche
                For nColonne = 0 To collTabelle.Count - 1
                    ' After a sheet change the tables wait for the item to be written again,
                    ' whole, on the new sheet.
                    If RipetiArticolo = True Then Exit For
                    ' A table exists for an item only as a file named after the table and the
                    ' trimmed item code; without the file the table is skipped.
                    If FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesDB & Collezione & "\Tabelle\" & collTabelle(nColonne) & "_C" & dRowsCatalogo("Codice").ToString.Trim & ".xml") = True Then
                        ' A sheet change can leave this loop before dsTabella is cleared below.
                        dsTabella.Tables.Clear()
                        dsTabella.ReadXml(ConfigurazioniSoftware.PercorsoFilesDB & Collezione & "\Tabelle\" & collTabelle(nColonne) & "_C" & dRowsCatalogo("Codice").ToString.Trim & ".xml")
                        dtTabella = dsTabella.Tables(0)
                        If collSort_Tabelle Is Nothing OrElse collSort_Tabelle(nColonne) Is Nothing Then
                            dvTabella = New DataView(dtTabella, String.Empty, String.Empty, DataViewRowState.CurrentRows)
                        Else
                            dvTabella = New DataView(dtTabella, String.Empty, collSort_Tabelle(nColonne), DataViewRowState.CurrentRows)
                        End If
                        ' An empty table writes nothing; a non-empty one leaves a blank row, then
                        ' a header row, then one row per data row.
                        If dvTabella.Count > 0 Then
                            If NewRow() = True Then
                                nArticolo -= 1
                                Exit For
                            End If
                            ' Only columns C1 to C10 with a title other than "@NO@" are used, in
                            ' the header and in each data row alike, so headers and values line
                            ' up.
                            For nColonne_DataTable = 1 To 10
                                If dvTabella.Table.Columns.Contains("C" & nColonne_DataTable.ToString) = True Then
                                    dcTabella = dvTabella.Table.Columns("C" & nColonne_DataTable.ToString)
                                    If collTitoli.ContainsKey(collTabelle.Item(nColonne) & "@" & dcTabella.ToString) Then
                                        If collTitoli(collTabelle.Item(nColonne) & "@" & dcTabella.ToString) <> "@NO@" Then
                                            ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Campo)
                                            ws.Cells(nRiga, nColonna).Value = collTitoli(collTabelle.Item(nColonne) & "@" & dcTabella.ToString)
                                            ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Tabella)
                                            ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.ScadenzaRientroSinistra)
                                            ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Scadenza)
                                            nColonna += 1
                                        End If
                                    End If
                                End If
                            Next nColonne_DataTable
                            ' Remembers the widest table so FormattaFoglio keeps the columns
                            ' tables use.
                            UsedColumnsInTable = Math.Max(UsedColumnsInTable, nColonna)
                            nColonna = 0
                            If NewRow() = True Then
                                nArticolo -= 1
                                Exit For
                            End If
                            For Each dvTabella_Row As DataRowView In dvTabella
                                For nColonne_DataTable = 1 To 10
                                    If dvTabella.Table.Columns.Contains("C" & nColonne_DataTable.ToString) = True Then
                                        dcTabella = dvTabella.Table.Columns("C" & nColonne_DataTable.ToString)
                                        If collTitoli.ContainsKey(collTabelle.Item(nColonne) & "@" & dcTabella.ToString) AndAlso collTitoli(collTabelle.Item(nColonne) & "@" & dcTabella.ToString) <> "@NO@" Then
                                            dcTabella = dvTabella.Table.Columns("C" & nColonne_DataTable.ToString)
                                            If dcTabella.DataType Is GetType(String) Then
                                                ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Campo)
                                                ws.Cells(nRiga, nColonna).Value = dvTabella_Row(dcTabella.ToString).ToString
                                                ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Wrap)
                                            ElseIf dcTabella.DataType Is GetType(Double) Then
                                                ws.Cells(nRiga, nColonna).Value = dvTabella_Row(dcTabella.ToString).ToString
                                                ' Numbers and dates take the Prezzo format, while
                                                ' strings take the field format with wrap.
                                                ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Prezzo)
                                            ElseIf dcTabella.DataType Is GetType(DateTime) Then
                                                ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Campo)
                                                If dvTabella_Row(dcTabella.ToString) IsNot DBNull.Value Then
                                                    DataTemp = Convert.ToDateTime(dvTabella_Row(dcTabella.ToString).ToString)
                                                    DataTemp = DataTemp.Date
                                                    ws.Cells(nRiga, nColonna).Value = DataTemp.ToShortDateString
                                                End If
                                                ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Prezzo)
                                            ElseIf dcTabella.DataType Is GetType(Boolean) Then
                                                ' A null flag reads as "-".
                                                If dvTabella_Row(dcTabella.ToString) Is DBNull.Value OrElse CType(dvTabella_Row(dcTabella.ToString), Boolean) = False Then
                                                    ws.Cells(nRiga, nColonna).Value = "-"
                                                Else
                                                    ws.Cells(nRiga, nColonna).Value = "X"
                                                End If
                                                ExcelFunctions.FormatCell(ws.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Tabella)
                                            End If
                                            nColonna += 1
                                        End If
                                    End If
                                Next nColonne_DataTable
                                nColonna = 0
                                If NewRow() = True Then
                                    nArticolo -= 1
                                    ' Exit For here leaves only this table's row loop. Later
                                    ' tables of the item are skipped, and the item is visited
                                    ' again on the new sheet.
                                    Exit For
                                End If
                            Next dvTabella_Row
                            nColonna = 0
                        End If
                        ' Releases this table before the next file is read into dsTabella.
                        dvTabella.Dispose()
                        dtTabella.Dispose()
                        dsTabella.Tables.Clear()
                        dsTabella.Dispose()
                    End If
                Next nColonne
                ' Skipped when a sheet change interrupted the tables, since the item is redone.
                If RipetiArticolo = False Then
                    'Se è la prima pagina formatto la larghezza della prima colonna con i nomi delle immagini
                    If nArticolo = 0 Then
                        ws.Cells(0, FirstColText).EntireColumn.AutoFit()
                    End If
                    'Dimensionamento immagini
                    If GestioneFoto = True Then
                        Dim nHeight As Integer = 0
                        ' Sums the heights of the rows this item used; if they fall short of the
                        ' photo size, the row at nRiga takes up the difference. For example, with
                        ' size 300 and three rows of 15, that row is set to 255.
                        For i = nRigaOld To nRiga - 1
                            nHeight += ws.Cells(i, 0).RowHeight
                        Next
                        If nHeight < DimensioneImmagine Then
                            ws.Cells(nRiga, 0).RowHeight = DimensioneImmagine - nHeight
                        End If
                        ' This padded row closes the item block when photos are on.
                        If NewRow() = True Then
                            nArticolo -= 1
                            ' This Exit For leaves the item loop itself. iArticolo has not
                            ' advanced, so the outer loop resumes with this item, written
                            ' whole on the new sheet.
                            RipetiArticolo = False
                            Exit For
                        End If
                    End If

                    'Gestione Page Break
                    nArticoliSuPagina += 1
                    ' After every ExcelSaltoPagina items the row after the item gets a manual page
                    ' break; since the counter is raised before the test, a setting of 0 or less
                    ' never matches.
                    If nArticoliSuPagina = Catalogo.ExcelSaltoPagina Then
                        ws.Cells(nRiga, 0).Clear()
                        ws.Cells(nRiga, 0).PageBreak = SpreadsheetGear.PageBreak.Manual
                        nArticoliSuPagina = 0
                    End If

                    'Segnalo il terminato della sottoroutine
                    nRigaOld = nRiga
                    ' The handler runs here, before iArticolo advances.
                    RaiseEvent ThreadTerminato()
                    iArticolo += 1
                End If
                ' Clears the flag so the next pass over the item writes it whole.
                RipetiArticolo = False
                ws = Nothing
            Next nArticolo
        Loop

        'Formatto l'ultimo foglio
        FormattaFoglio()

        'Collect garbage
        GC.Collect()
        GC.WaitForPendingFinalizers()

        'Mostro l'applicazione che ha generato il file
        ExcelFunctions.ShowWorkbook(Workbook, ConfigurazioniSoftware)

        'Segnalo il terminato dell'elaborazione
        RaiseEvent ElaborazioneTerminata()
    End Sub

    ''' <summary>
    ''' Moves the cursor down one row and returns True only when that passes the row limit, after a
    ''' new sheet has been started at row 0; callers then lower nArticolo and leave their loop so
    ''' the item restarts.
    ''' </summary>
    Private Function NewRow() As Boolean

        NewRow = False
        nRiga += 1
        If nRiga > excelWorksheetMAXRows Then
            'Nuovo foglio
            NuovoFoglio()
            ' Read in the item loop: while True, the rest of the item, tables included, is skipped
            ' and iArticolo is not advanced.
            RipetiArticolo = True
            NewRow = True
        End If
    End Function

    Private Sub NuovoFoglio()
        ' With nRigaOld at 0, no completed item marks where to trim. Otherwise rows from the limit
        ' back to nRigaOld, the unfinished item's start, are deleted from the bottom up, and
        ' errors are ignored.
        If nRigaOld > 0 Then
            'Elimino le righe successive all'ultimo articolo inserito
            Try
                For i As Integer = excelWorksheetMAXRows To nRigaOld Step -1
                    Worksheet.Cells(i, 0).EntireRow.Delete()
                Next
            Catch ex As Exception
            End Try
        End If
        ' The unfinished item's shapes, from the last index down to nLastImmagine, are deleted in
        ' reverse so lower indexes stay valid.
        If nLastImmagine > 0 Then
            'Elimino le immagini successive all'ultimo articolo inserito
            Try
                If GestioneFoto = True Then
                    For i As Integer = nImmagine - 1 To nLastImmagine Step -1
                        Worksheet.Shapes(i).Delete()
                    Next i
                End If
            Catch ex As Exception
            End Try
        End If

        'Formatto il foglio
        If nWorksheets > 0 Then FormattaFoglio()

        ' Reuses sheets the workbook already has before adding more; sheets are named 1, 2, 3 in
        ' order of creation.
        nWorksheets += 1
        If nWorksheets > Workbook.Worksheets.Count Then
            Worksheet = Workbook.Worksheets.Add
        Else
            Worksheet = Workbook.Worksheets(nWorksheets - 1)
        End If
        Worksheet.Name = nWorksheets.ToString

        'Reimposto nRiga, nColonna e nRigaOld a 0
        nRiga = 0
        nColonna = 0
        nRigaOld = 0
        nImmagine = 0

    End Sub

    ''' <summary>
    ''' Formats the sheet in Worksheet: autofits and caps widths at 80 from the text column on,
    ''' then, with photos, sizes the image columns and removes the empty gap columns.
    ''' </summary>
    Private Sub FormattaFoglio()
        Dim ws As SpreadsheetGear.IWorksheet = Worksheet
        Dim iColonnaWidth As Integer
        'Autofit delle colonne
        ws.UsedRange.Columns.AutoFit()
        For iColonnaWidth = 0 To ws.UsedRange.Columns.ColumnCount - 1
            ' Offsets from FirstColText, so with text at column 201 the capped columns start
            ' there.
            If ws.Cells(0, FirstColText + iColonnaWidth).ColumnWidth > 80 Then
                ws.Cells(0, FirstColText + iColonnaWidth).ColumnWidth = 80
            End If
        Next iColonnaWidth

        'Se ci sono immagini
        If GestioneFoto = True Then
            Dim dImmagineWidth As Double
            ' Column 1, column 50 and a row beyond the limit serve as measuring cells; their
            ' original sizes are put back at the end.
            Dim d1ColumnWidth As Double = ws.Cells(0, 1).ColumnWidth
            Dim d50ColumnWidth As Double = ws.Cells(0, 50).ColumnWidth
            Dim d65536RowHeight As Double = ws.Cells(excelWorksheetMAXRows + 10, 0).RowHeight
            ws.Cells(0, 50).ColumnWidth = 20
            ws.Cells(excelWorksheetMAXRows + 10, 0).RowHeight = 20
            For iColonnaWidth = FirstColImage To nImmaginiMAX + nImmaginiMAX
                ' A 20-point row height divided by the point width of a column 20 wide converts
                ' points to column-width units; times the image size plus a margin of 5 this gives
                ' each image column's width, from FirstColImage to twice nImmaginiMAX.
                ws.Cells(0, iColonnaWidth).ColumnWidth = ws.Cells(excelWorksheetMAXRows + 10, 50).Height / ws.Cells(1, 50).Width * (DimensioneImmagine + 5)
            Next
            ws.Cells(0, FirstColImage + 1).ColumnWidth = ws.Cells(0, FirstColImage).ColumnWidth

            'Elimino ogni colonna senza immagini
            For iColonnaWidth = FirstColText - 1 To FirstColImage + nImmaginiMAX + 1 Step -1
                If iColonnaWidth >= UsedColumnsInTable Then
                    ws.Cells(0, iColonnaWidth).EntireColumn.Delete()
                End If
            Next iColonnaWidth

            ' Column 2 is given at least the width column 1 had before formatting.
            dImmagineWidth = ws.Cells(0, 2).ColumnWidth
            If d1ColumnWidth > dImmagineWidth Then ws.Cells(0, 2).ColumnWidth = d1ColumnWidth
            ws.Cells(0, 50).ColumnWidth = d50ColumnWidth
            ws.Cells(excelWorksheetMAXRows + 10, 0).RowHeight = d65536RowHeight
            ' Restarts the extra-photo count for the next sheet.
            nImmaginiMAX = 0
        End If
        ws = Nothing
    End Sub

    'Codice associato all'evento che indica la fine di un Sub
    Private Sub clsThread_ThreadTerminato() Handles Me.ThreadTerminato
        NumeroRigheEsportate += 1
        'Engine Continua
        If NumeroRigheEsportate < dvArticoli.Count Then
            RaiseEvent ContinuaElaborazione()
        End If
    End Sub

    ''' <summary>
    ''' Collection folder name, joined to PercorsoFilesDB for the Foto and Tabelle paths.
    ''' </summary>
    Public Property Collezione() As String
        Get
            Return _Collezione
        End Get
        Set(ByVal value As String)
            If value = _Collezione Then Exit Property
            _Collezione = value
        End Set
    End Property
    Private _Collezione As String

    ''' <summary>
    ''' Turns on photo placement, image column sizing and the padding of item rows to the photo
    ''' height.
    ''' </summary>
    Public Property GestioneFoto() As Boolean
        Get
            Return _GestioneFoto
        End Get
        Set(ByVal value As Boolean)
            If value = _GestioneFoto Then Exit Property
            _GestioneFoto = value
        End Set
    End Property
    Private _GestioneFoto As Boolean

    Public Property ExportTo() As String
        Get
            Return _ExportTo
        End Get
        Set(ByVal value As String)
            If value = _ExportTo Then Exit Property
            _ExportTo = value
        End Set
    End Property
    Private _ExportTo As String

End Class
