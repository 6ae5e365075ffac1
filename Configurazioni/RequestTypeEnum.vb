''' <summary>
''' Five request kinds, each with a fixed integer code from 0 to 4.
''' </summary>
Public Enum RequestTypeEnum As Integer
	[VerificaAssistenza] = 0
	[AcquistoLicenza] = 1
	[RinnovoAssistenza] = 2
	[RegistrationActivation] = 3
	[OttieniCredenziali] = 4
End Enum
