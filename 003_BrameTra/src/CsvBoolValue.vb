''' <summary>
''' Two members choose a CSV boolean text form: TrueFalse = 0, OneZero = 1.
''' </summary>
Public Enum CsvBoolValue
	TrueFalse = 0
	OneZero = 1
End Enum
