''' <summary>
''' Names shared by the address code: an error code, the table names and two column names.
''' </summary>
Public Class UiAdressenKonstanten

    Public Const ErrLizenzpruefung As Int16 = 5201

    Structure Tabellen
        Public Const TableAdressen As String = "ELBELORAdressen"
        Public Const TableKtoKorrent As String = "ELBELORKontokorrent"
        Public Const TableBankVerbD As String = "ELBELORBankverbindungenD"
        Public Const TableFestkonten As String = "ELBELORFestkonten"
    End Structure

    Public Const UiBankVerbId As String = "BankverbindungID"
    ''' <summary>
    ''' Formatted into the lookup queries as a column of the addresses table, so it must match that
    ''' column's name.
    ''' </summary>
    Public Const UserfieldEmpfaengerExtern As String = "USER_EmpfaengerExtern"

End Class
