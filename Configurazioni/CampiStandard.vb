''' <summary>
''' Modulo che memorizza le definizioni dei nomi dei tipi di campo definiti nelle configurazioni
''' </summary>
''' <remarks></remarks>
Public Module CampiStandard
    ''' <summary>
    ''' Etichetta di un campo testo
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Testo_Codice() As String
        Get
            Return "TESTO"
        End Get
    End Property

    ''' <summary>
    ''' Etichetta di un campo numerico
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Numero_Codice() As String
        Get
            Return "NUMERO"
        End Get
    End Property

    ''' <summary>
    ''' Etichetta di un campo data
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Data_Codice() As String
        Get
            Return "DATA"
        End Get
    End Property

    ''' <summary>
    ''' Etichetta di un campo combo 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Combo_Codice() As String
        Get
            Return "COMBO"
        End Get
    End Property

    ''' <summary>
    ''' Etichetta di un campo combo dropdown
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property ComboDropDown_Codice() As String
        Get
            Return "COMBO DROPDOWN"
        End Get
    End Property
    ''' <summary>
    ''' Etichetta di un campo checkbox
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Check_Codice() As String
        Get
            Return "CHECK"
        End Get
    End Property

    ''' <summary>
    ''' Etichetta d'un campo file
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property File_Codice() As String
        Get
            Return "FILE"
        End Get
    End Property

    ''' <summary>
    ''' Etichetta di un campo indirizzo web
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Link_Codice() As String
        Get
            Return "LINK"
        End Get
    End Property

    ''' <summary>
    ''' Etichetta di un campo tabella 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Tabella_Codice() As String
        Get
            Return "TABELLA"
        End Get
    End Property

    ''' <summary>
    ''' Etichetta di un campo di tipo chiamata javascript per aggiornare il catalogo libri di OpenLibrary
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property OpenLibrary_Codice() As String
        Get
            Return "LIBRI-OPENLIBRARY"
        End Get
    End Property
End Module
