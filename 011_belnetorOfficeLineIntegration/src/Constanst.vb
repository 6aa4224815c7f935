Module Constanst
    ''' <summary>
    ''' Shared error numbers. Callers that compare against them depend on these exact values.
    ''' </summary>
    Public Const ERR_PPSRueckmeldung As Int32 = 5004
    Public Const ERR_PPS_ARTIKEL_MISMATCH As Int32 = 5000 ' Die Fehlernummer muss für alle IPpsMaterialbuchungen innerhalb der Anwendung identisch sein, da diese beim Protokollieren verraten werden muss.
    Public Const ERR_ZIELLAGER_UNGUELTIG As Int32 = 5218
    Public Const ERR_PaletteMeldung As Int32 = 5205
    Public Const SEMA_FA_BELEG_NAME As String = "Fertigungsauftrag"

#Region "UserFieldsForMDE"

    ''' <summary>
    ''' User-field names. Changing a value changes which field is accessed.
    ''' </summary>
    Public Const USERFIELD_LAG_ISTEXTERN As String = "USER_IstExtern"
    Public Const USERFIELD_LAG_STANDORT As String = "USER_Standort"
    Public Const USERFIELD_LAG_MDE_KOM_PRIO As String = "USER_MdeKomPrio"
    Public Const USERFIELD_LAG_MDE_KOM_BEREICH As String = "USER_MdeKomBereich"

#End Region

End Module
