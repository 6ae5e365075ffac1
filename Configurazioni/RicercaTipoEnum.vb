''' <summary>
''' Two search modes, Inizio and Contiene, with fixed integer codes 0 and 1.
''' </summary>
Public Enum RicercaTipoEnum As Integer
	[Inizio] = 0
	[Contiene] = 1
End Enum
