''' <summary>
''' Holds string constants whose values are user-field names, each beginning with USER_; the
''' prefixes of the constant names group them as ART, FA, PPS or CHARGEN fields. There is no state
''' or behaviour, only names for other code to use. Being Const, the values are compiled into every
''' referencing assembly, so changing one means rebuilding those callers.
''' USERFIELD_PPS_UEBERNAHME_CHARGE_IN_FERTIGARTIKEL repeats the value of the same-named constant in
''' UserFieldsPps.
''' </summary>
Public Class UserFieldsChargen

    Public Const USERFIELD_ART_MHD As String = "USER_MHD"

    Public Const USERFIELD_ART_CHARGENWECHSEL_ZEIT As String = "USER_ChargenwechselNachZeit"
    Public Const USERFIELD_ART_CHARGENWECHSEL_MENGE As String = "USER_ChargenwechselNachMenge"
    Public Const USERFIELD_ART_CHARGENWECHSEL_SCHICHT As String = "USER_ChargenwechselNachSchicht"

    Public Const USERFIELD_ART_BRUTTOGEWICHT As String = "USER_Bruttogewicht"
    Public Const USERFIELD_ART_NETTOGEWICHT As String = "USER_Nettogewicht"

    Public Const USERFIELD_ART_PAL_MENGE_AENDERBAR As String = "USER_PaletteMengeIstAenderbar"
    Public Const USERFIELD_ART_MEHRPRODUKTION_ZULAESSIG As String = "USER_MehrproduktionZulaessig"
    Public Const USERFIELD_ART_FA_CHARGE_OHNE_MHDWECHSEL As String = "USER_FAChargeOhneMHDWechsel"

    ''' <summary>
    ''' The value is abbreviated to USER_CharEtikIntervall and differs from the constant name, so
    ''' search by the value string when tracing this field.
    ''' </summary>
    Public Const USERFIELD_ART_PROBEN_ETIKETT_INTERVALL As String = "USER_CharEtikIntervall"
    ''' <summary>
    ''' Same value as the constant above plus a Counter suffix; the two are distinct fields.
    ''' </summary>
    Public Const USERFIELD_ART_PROBEN_ETIKETT_INTERVALL_COUNTER As String = "USER_CharEtikIntervallCounter"
    Public Const USERFIELD_ART_PROBEN_ETIKETT_DRUCKER As String = "USER_ProbenetikettDrucker"
    Public Const USERFIELD_ART_PROBEN_ETIKETT_BERICHT As String = "USER_ProbenetikettBericht"
    Public Const USERFIELD_ART_PROBEN_ETIKETT_ANZAHL As String = "USER_ProbenetikettAnzahl"

    Public Const USERFIELD_ART_VERWEILDAUER_MODUS As String = "USER_VerweildauerModus"

    Public Const USERFIELD_ART_VERWEILDAUER_HERSTELLER As String = "USER_VerweildauerHersteller"
    Public Const USERFIELD_ART_VERWEILDAUER_ZENTRALLAGER As String = "USER_VerweildauerZentrallager"
    Public Const USERFIELD_ART_VERWEILDAUER_VERKAUFSSTELLE As String = "USER_VerweildauerVerkaufsstelle"
    Public Const USERFIELD_ART_VERWEILDAUER_ENDVERBRAUCHER As String = "USER_VerweildauerEndverbraucher"

    Public Const USERFIELD_ART_CHARGE_MANUELLE_EINGABE As String = "USER_ChargennummerManuelleEingabe"
    Public Const USERFIELD_ART_CHARGENNUMMER_REGEL As String = "USER_ChargennummerRegel"
    Public Const USERFIELD_ART_CHARGENNUMMER_PRAEFIX As String = "USER_ChargennummerPraefix"
    Public Const USERFIELD_ART_CHARGENNUMMER_SUFFIX As String = "USER_ChargennummerSuffix"

    'Chargenwechsel nach Mengendifferenz
    Public Const USERFIELD_ART_CHARGENWECHSEL_MENGE_DIFF As String = "USER_ChargenwechselNachMengeDiff"

    'Chargenwechsel nach Datumswechsel
    Public Const USERFIELD_ART_CHARGENWECHSEL_NACH_DATUMSWECHSEL As String = "USER_ChargenwechselNachDatumswechsel"

    'Chargenwechsel nach Fertigungsauftrag
    Public Const USERFIELD_ART_CHARGENWECHSEL_NACH_FAWECHSEL As String = "USER_ChargenwechselJeFertigungsauftrag"

    ''' <summary>
    ''' The value uses WE where the constant name has WARENEINSATZ.
    ''' </summary>
    Public Const USERFIELD_ART_CHARGENWECHSEL_WARENEINSATZ_FORTSETZEN As String = "USER_ChargenwechselWEFortsetzen"

    'Format der Chargennummer, wenn keine Vorgabe vorhanden ist.
    Public Const USERFIELD_ART_CHARGE_SONDERREGEL As String = "USER_ChargenSonderregel"

    'Format des MHD, wenn keine Vorgabe vorhanden ist.
    Public Const USERFIELD_ART_MHD_SONDERREGEL As String = "USER_MHDSonderregel"

    ''' <summary>
    ''' A separate field from USERFIELD_ART_CHARGENWECHSEL_ZEIT; the two values differ only by the
    ''' trailing ME.
    ''' </summary>
    Public Const USERFIELD_ART_CHARGENWECHSEL_ZEIT_ME As String = "USER_ChargenwechselNachZeitME"

    Public Const USERFIELD_ART_MHD_ME As String = "USER_MHDME"
    Public Const USERFIELD_ART_MHD_MAX As String = "USER_MHDMax"
    Public Const USERFIELD_ART_MHD_AUF_TAG_IM_MONAT As String = "USER_MHDaufTagImMonat"
    Public Const USERFIELD_ART_MHD_AUF_WOCHENTAG As String = "USER_MHDaufWochentag"
    Public Const USERFIELD_ART_MHD_MANUELLE_EINGABE As String = "USER_MHDManuelleEingabe"

    Public Const USERFIELD_ART_CHARGE_OHNE_MHD As String = "USER_IstChargeOhneMHD"

    'Für jede Palette muss eine Probe gezogen werden
    Public Const USERFIELD_ART_CHARGEN_PROBE_JE_PALETTE As String = "USER_ChargenProbeJePalette"

    'Charge wird sofort freigegeben
    Public Const USERFIELD_ART_CHARGE_SOFORT_FREIGEBEN As String = "USER_ChargeSofortFreigeben"

    'Das letzte MHD als Vorlage im FA-Beleg abspeichern
    Public Const USERFIELD_ART_MHDVORLAGE As String = "USER_MHDVorlage"

    'Das letzte MHD im FA-Beleg abspeichern (Autozähler Datumswechsel)
    Public Const USERFIELD_FA_LETZTES_MHD As String = "USER_FALetztesMHD"

    'Chargen von Einsatz- und Fertigartikel in FA-Beleg übernehmen
    Public Const USERFIELD_PPS_UEBERNAHME_CHARGE_IN_FERTIGARTIKEL As String = "USER_UebernahmeChargeInFertigartikel"

    'Das letzte Charge diese Basis
    Public Const USERFIELD_FA_CHARGE_VORLAGE As String = "USER_ChargePalVorlage"


    ''' <summary>
    ''' Holds the same string as USERFIELD_CHARGEN_INAKTIV below, so both constants address one
    ''' field, and a change to the name has to be made in both.
    ''' </summary>
    Public Const USERFIELD_CHARGEN_IST_INAKTIV As String = "USER_IstInaktiv"
    Public Const USERFIELD_CHARGEN_SCHICHTID As String = "USER_SchichtID"
    Public Const USERFIELD_CHARGEN_SCHICHTNUMMER As String = "USER_Schichtnummer"
    ''' <summary>
    ''' The value ends in FaBelID, so searching for the constant's FAID spelling will not find it.
    ''' </summary>
    Public Const USERFIELD_CHARGEN_FAID As String = "USER_FaBelID"
    Public Const USERFIELD_CHARGEN_MASCHINENNR As String = "USER_MaschinenNr"
    Public Const USERFIELD_CHARGEN_ERSTELLT_DATUM As String = "USER_ErstelltDatum"
    Public Const USERFIELD_CHARGEN_FREIGABE As String = "USER_IstFreigegeben"
    Public Const USERFIELD_CHARGEN_FREIGABE_DATUM As String = "USER_Freigabedatum"
    Public Const USERFIELD_CHARGEN_FREIGEGEBEN_VON As String = "USER_FreigegebenVon"
    Public Const USERFIELD_CHARGEN_SPERRGRUND As String = "USER_Sperrgrund"
    Public Const USERFIELD_CHARGEN_CHARGE_EXTERN As String = "USER_ChargeExtern"
    ''' <summary>
    ''' These three constants end in the same words as the VERWEILDAUER field names except
    ''' ENDVERBRAUCHER, which has no counterpart here.
    ''' </summary>
    Public Const USERFIELD_CHARGEN_AUSLIEFERTERMIN_HERSTELLER As String = "USER_AuslieferterminHersteller"
    Public Const USERFIELD_CHARGEN_AUSLIEFERTERMIN_ZENTRALLAGER As String = "USER_AuslieferterminZentrallager"
    Public Const USERFIELD_CHARGEN_AUSLIEFERTERMIN_VERKAUFSSTELLE As String = "USER_AuslieferterminVerkaufsstelle"
    Public Const USERFIELD_CHARGEN_INAKTIV As String = "USER_IstInaktiv"

End Class
