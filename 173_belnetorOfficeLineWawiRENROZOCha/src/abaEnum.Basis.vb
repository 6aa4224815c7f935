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

    ''' <summary>Settings 250203896 (flag the open item of a delivery by the release state of its batches) and 250203897 (clear
    ''' the flag again), which BasicFunctions.SetStatusOffenerPosten(Reverse) read: 0 off, then the options in the order both
    ''' versions list them (086's ChargenConstants numbers the same settings: one state, another, either, all but one).</summary>
    Public Enum FreigabeStatusPelriroOpKlaerung
        Deaktiviert = 0
        Freigeschaltet = 1
        Gesperrt = 2
        FreigeschaltetOderGesperrt = 3
        Automatik = 4
    End Enum

    Public Enum FreigabeStatusPelriroOpKlaerungReverse
        Deaktiviert = 0
        Freigeschaltenauslagern = 1
        Gesperrtauslagern = 2
        EntweederGesperrtOderFreigeschaltenauslagern = 3
    End Enum

End Class
