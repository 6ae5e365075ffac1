''' <summary>
''' Values are explicit, so any new member must not reuse 0 or 1.
''' </summary>
Public Enum TipiRicercaClass As Integer
	''' <summary>
	''' indica che la parola cercata deve coincidere con quella della lista
	''' </summary>
	''' <remarks></remarks>
	[RicercaEsatta] = 0
	''' <summary>
	''' indica che la parola cercata può corrispondere ad una parte della parola della tabella
	''' </summary>
	''' <remarks></remarks>
	[RicercaParziale] = 1
End Enum
