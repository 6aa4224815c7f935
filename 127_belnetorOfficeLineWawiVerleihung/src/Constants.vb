''' <summary>
''' Names of the two print tables, a short message number and an integer error code.
''' </summary>
Friend Module Constants

    Public Const TableNamePrintVerleihbestand As String = "abaTblPrintVerleihbestand"

    Public Const TableNamePrintPartie As String = "abaTblPrintVerleihBelPosPartie"

    Public Const NLS_ErrVerleihBuchung As Short = 1028

    Public Const ErrVerleihBuchung As Integer = 250200804

End Module
