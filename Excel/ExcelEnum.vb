''' <summary>
''' Formats that FunzioniExcel.FormatCell applies to a cell, one at a time.
''' </summary>
Public Class ExcelEnum
    Public Enum tFormat
        ''' <summary>Number format "@": the value is kept as text.</summary>
        Format_Text
        AlineamentoOrizzontale_Sinistra
        AlineamentoOrizzontale_Centrato
        AlineamentoOrizzontale_Destra
        AlineamentoVerticale_Centrato
        ''' <summary>Thin grey border on the four edges.</summary>
        Format_BordatoGrigio
        Font_Bold
        ''' <summary>Text wraps inside the cell.</summary>
        ACapoAutomatico
        ''' <summary>A field of the catalogue: text, top-left aligned.</summary>
        Campo
        ''' <summary>The cell's column is fitted to the cell's text.</summary>
        Autofit
        ''' <summary>A field's title: bold, top aligned.</summary>
        Scadenza
        ''' <summary>Long text: wrapped, top-left aligned.</summary>
        Memo
        ''' <summary>Wrapped, top aligned.</summary>
        Wrap
        ''' <summary>A cell of a detail table: thin border on the four edges.</summary>
        Tabella
        ''' <summary>Indented one level from the left.</summary>
        ScadenzaRientroSinistra
        ''' <summary>Two decimals with thousands separator, right aligned.</summary>
        Prezzo
    End Enum
End Class
