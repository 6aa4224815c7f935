''' <summary>
''' Shared numeric codes: three short message-text identifiers and one license-check error number.
''' </summary>
Module [Const]

	Public Const NLS_Lizenzpruefung_Failed As Short = 101
	Public Const NLS_ErrCheckLicense As Short = 104
	Public Const NLS_ErrFunctionCall As Short = 105
	Public Const Err_Lizenzpruefung As Short = 5201

End Module
