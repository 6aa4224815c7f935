' The rest of 173's abaEnum: the release states, licence ids and list ids its callers reach through it (abaEnum.abaFREIGABE_STATUS,
' abaEnum.SECURITY_APPS, ...) are those of 131's Basic.abaEnum and 011's Integration.abaEnum; and the company properties
' (Mandant.PropertyManager) that ChargenFunctions reads as abaEnum.MandantenProperty, which no folder defines (ids of our own).
Partial Public Class abaEnum
    Inherits belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum

    Public Enum MandantenProperty
        abaGLOBAL_ChangeOldStyle = 250203950
        abaPPS_Chargen_Palingen_WennVorhanden = 250203951
        abaCharge_FreigeschaltetImPool = 250203952
    End Enum

End Class
