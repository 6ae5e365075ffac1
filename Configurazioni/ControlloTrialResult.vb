''' <summary>
''' Indica se il controllo applicativo di Trial è disattivato, se è attivo ma non c'è una scadenza o se è attivo ed è presente la data di scadenza
''' </summary>
Public Enum ControlloTrialResult As Integer
	''' <summary>
	''' Explicit values 0 to 2 follow the order in the summary above.
	''' </summary>
	[Disabled] = 0
	[TrialMode] = 1
	[Licensed] = 2
End Enum
