' The release states of batches, pallets and serial numbers (belnetor.OfficeLine.Integration.abaEnum), which no
' folder of the first commit declares. The numbers are those that belnetor.Shared.FreigabeStatus (109) and the
' MdeNext data (122) store for the same states.
Namespace Global.belnetor.OfficeLine.Integration.abaEnum

    Public Enum abaFREIGABE_STATUS As Short
        UNBEKANNT = 0
        GESPERRT = 1
        UNBEPROBT = 2
        FREIGEGEBEN = 3
        SONDERFREIGABE = 4
    End Enum

End Namespace
