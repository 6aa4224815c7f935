' The release-state enumeration of the COM type library draroRel (170 declares its other interfaces), which 182's batch
' classes hand to COM clients: numbered as 011's abaFREIGABE_STATUS.
Namespace draroRel
    Public Enum abaFREIGABE_STATUS As Short
        UNBEKANNT = 0
        GESPERRT = 1
        UNBEPROBT = 2
        FREIGEGEBEN = 3
        SONDERFREIGABE = 4
    End Enum
End Namespace
