Imports SpreadsheetGear

''' <summary>
''' Cell formats, column letters and the window that shows a finished workbook.
''' </summary>
Public Class FunzioniExcel

    ''' <summary>
    ''' Applies exactly one format per call, so a cell that needs several is formatted by calling
    ''' this again for each. Every case sets only its own properties and leaves the rest of the cell
    ''' as it was, so later calls add to earlier ones. A value with no case below leaves the cell
    ''' unchanged.
    ''' </summary>
    Public Sub FormatCell(ByVal Cella As IRange, ByVal Formato As ExcelEnum.tFormat)
        With Cella
            Select Case Formato
                Case ExcelEnum.tFormat.Format_Text
                    .NumberFormat = "@"
                Case ExcelEnum.tFormat.AlineamentoOrizzontale_Sinistra
                    .HorizontalAlignment = HAlign.Left
                Case ExcelEnum.tFormat.AlineamentoOrizzontale_Centrato
                    .HorizontalAlignment = HAlign.Center
                Case ExcelEnum.tFormat.AlineamentoOrizzontale_Destra
                    .HorizontalAlignment = HAlign.Right
                Case ExcelEnum.tFormat.AlineamentoVerticale_Centrato
                    .VerticalAlignment = VAlign.Center
                Case ExcelEnum.tFormat.Format_BordatoGrigio
                    .Borders.LineStyle = LineStyle.Continuous
                    .Borders.Color = Color.Gray
                Case ExcelEnum.tFormat.Font_Bold
                    .Font.Bold = True
                Case ExcelEnum.tFormat.ACapoAutomatico
                    .WrapText = True
                Case ExcelEnum.tFormat.Campo
                    .NumberFormat = "@"
                    .HorizontalAlignment = HAlign.Left
                    .VerticalAlignment = VAlign.Top
                Case ExcelEnum.tFormat.Autofit
                    ' Fits the width of the columns that the range spans, not just one cell.
                    .Columns.AutoFit()
                Case ExcelEnum.tFormat.Scadenza
                    .Font.Bold = True
                    .VerticalAlignment = VAlign.Top
                Case ExcelEnum.tFormat.Memo
                    .WrapText = True
                    .HorizontalAlignment = HAlign.Left
                    .VerticalAlignment = VAlign.Top
                Case ExcelEnum.tFormat.Wrap
                    .WrapText = True
                    .VerticalAlignment = VAlign.Top
                Case ExcelEnum.tFormat.Tabella
                    .Borders.LineStyle = LineStyle.Continuous
                Case ExcelEnum.tFormat.ScadenzaRientroSinistra
                    .IndentLevel = 1
                ' Uses a fixed two-decimal format, so the separators shown follow the culture of
                ' whoever opens the workbook.
                Case ExcelEnum.tFormat.Prezzo
                    .NumberFormat = "#,##0.00"
                    .HorizontalAlignment = HAlign.Right
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Letters of a zero-based column: 0 gives A, 25 Z, 26 AA, 701 ZZ, 702 AAA.
    ''' </summary>
    Public Function StringaColonna(ByVal Colonna As Integer) As String
        Dim Stringa As String = String.Empty
        ' Shifts to one-based so that each letter works as a base-26 digit from 1 to 26, with no
        ' zero digit. A negative column skips the loop and gives an empty string.
        Colonna += 1
        Do While Colonna > 0
            ' Takes the last letter first and puts it in front. For example, column 27 becomes 28:
            ' (28-1) Mod 26 = 1 gives "B", then (28-1)\26 = 1 gives "A", so the result is "AB".
            Stringa = Chr(Asc("A") + (Colonna - 1) Mod 26) & Stringa
            Colonna = (Colonna - 1) \ 26
        Loop
        Return Stringa
    End Function

    ''' <summary>
    ''' Shows the workbook in the program's spreadsheet window, from which the user saves it, and
    ''' returns when the window is closed.
    ''' </summary>
    Public Sub ShowWorkbook(ByVal Workbook As IWorkbook, ByVal ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware)
        ' The Using block disposes of the designer once the modal dialog returns.
        Using Designer As New SpreadsheetGear.Windows.Forms.WorkbookDesigner
            ' Applies the program's standard window setup before the window is shown.
            ConfigurazioniSoftware.DefinizioneObjStd(Designer)
            Designer.Workbook = Workbook
            ' Blocks here until the user closes the window.
            Designer.ShowDialog()
        End Using
    End Sub

End Class
