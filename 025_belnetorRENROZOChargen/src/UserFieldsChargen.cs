/*
 * Collects the names of user-defined fields as string constants, each value starting with USER_.
 * The constant names group them by the prefixes ARTIKEL_, FA_, PPS_ and CHARGEN_. Several constant
 * names differ from the field names they hold.
 */
namespace belnetor.RENROZO.Chargen
{
    /// <summary>
    /// Being const, the values are copied into each compiled caller. Changing one takes effect in
    /// other assemblies only after they are rebuilt, and it also changes which stored field is
    /// addressed.
    /// </summary>
    public class UserFieldsChargen
    {
        public const string ARTIKEL_MHD = "USER_MHD";
        public const string ARTIKEL_CHARGENWECHSEL_ZEIT = "USER_ChargenwechselNachZeit";
        public const string ARTIKEL_CHARGENWECHSEL_MENGE = "USER_ChargenwechselNachMenge";
        public const string ARTIKEL_CHARGENWECHSEL_SCHICHT = "USER_ChargenwechselNachSchicht";
        public const string ARTIKEL_BRUTTOGEWICHT = "USER_Bruttogewicht";
        public const string ARTIKEL_NETTOGEWICHT = "USER_Nettogewicht";
        public const string ARTIKEL_PAL_MENGE_AENDERBAR = "USER_PaletteMengeIstAenderbar";
        public const string ARTIKEL_MEHRPRODUKTION_ZULAESSIG = "USER_MehrproduktionZulaessig";
        /// <summary>
        /// The constant name and the field name differ here and in several constants below, so
        /// search stored data by the value, not by the constant name.
        /// </summary>
        public const string ARTIKEL_FA_CHARGE_OHNE_MHDWECHSEL = "USER_FAChargeOhneMHDWechsel";
        /// <summary>
        /// Both the interval and its counter are stored under the abbreviated CharEtik names,
        /// unlike the ProbenEtikett printer, report and count fields below.
        /// </summary>
        public const string ARTIKEL_PROBEN_ETIKETT_INTERVALL = "USER_CharEtikIntervall";
        public const string ARTIKEL_PROBEN_ETIKETT_INTERVALL_COUNTER = "USER_CharEtikIntervallCounter";
        public const string ARTIKEL_PROBEN_ETIKETT_DRUCKER = "USER_ProbenetikettDrucker";
        public const string ARTIKEL_PROBEN_ETIKETT_BERICHT = "USER_ProbenetikettBericht";
        public const string ARTIKEL_PROBEN_ETIKETT_ANZAHL = "USER_ProbenetikettAnzahl";
        public const string ARTIKEL_VERWEILDAUER_MODUS = "USER_VerweildauerModus";
        public const string ARTIKEL_VERWEILDAUER_HERSTELLER = "USER_VerweildauerHersteller";
        public const string ARTIKEL_VERWEILDAUER_ZENTRALLAGER = "USER_VerweildauerZentrallager";
        public const string ARTIKEL_VERWEILDAUER_VERKAUFSSTELLE = "USER_VerweildauerVerkaufsstelle";
        public const string ARTIKEL_VERWEILDAUER_ENDVERBRAUCHER = "USER_VerweildauerEndverbraucher";
        public const string ARTIKEL_CHARGE_MANUELLE_EINGABE = "USER_ChargennummerManuelleEingabe";
        public const string ARTIKEL_CHARGENNUMMER_REGEL = "USER_ChargennummerRegel";
        public const string ARTIKEL_CHARGENNUMMER_PRAEFIX = "USER_ChargennummerPraefix";
        public const string ARTIKEL_CHARGENNUMMER_SUFFIX = "USER_ChargennummerSuffix";
        public const string ARTIKEL_CHARGENWECHSEL_MENGE_DIFF = "USER_ChargenwechselNachMengeDiff";
        public const string ARTIKEL_CHARGENWECHSEL_NACH_DATUMSWECHSEL = "USER_ChargenwechselNachDatumswechsel";
        /// <summary>
        /// Named NACH_FAWECHSEL in code but JeFertigungsauftrag in the field.
        /// </summary>
        public const string ARTIKEL_CHARGENWECHSEL_NACH_FAWECHSEL = "USER_ChargenwechselJeFertigungsauftrag";
        /// <summary>
        /// WARENEINSATZ is shortened to WE in the field name.
        /// </summary>
        public const string ARTIKEL_CHARGENWECHSEL_WARENEINSATZ_FORTSETZEN = "USER_ChargenwechselWEFortsetzen";
        public const string ARTIKEL_CHARGE_SONDERREGEL = "USER_ChargenSonderregel";
        public const string ARTIKEL_MHD_SONDERREGEL = "USER_MHDSonderregel";
        public const string ARTIKEL_CHARGENWECHSEL_ZEIT_ME = "USER_ChargenwechselNachZeitME";
        public const string ARTIKEL_MHD_ME = "USER_MHDME";
        public const string ARTIKEL_MHD_MAX = "USER_MHDMax";
        public const string ARTIKEL_MHD_AUF_TAG_IM_MONAT = "USER_MHDaufTagImMonat";
        public const string ARTIKEL_MHD_AUF_WOCHENTAG = "USER_MHDaufWochentag";
        public const string ARTIKEL_MHD_MANUELLE_EINGABE = "USER_MHDManuelleEingabe";
        /// <summary>
        /// A separate field from ARTIKEL_FA_CHARGE_OHNE_MHDWECHSEL above, despite the similar name.
        /// </summary>
        public const string ARTIKEL_CHARGE_OHNE_MHD = "USER_IstChargeOhneMHD";
        public const string ARTIKEL_CHARGEN_PROBE_JE_PALETTE = "USER_ChargenProbeJePalette";
        public const string ARTIKEL_CHARGE_SOFORT_FREIGEBEN = "USER_ChargeSofortFreigeben";
        public const string ARTIKEL_MHDVORLAGE = "USER_MHDVorlage";
        /// <summary>
        /// The FA_ and PPS_ constants follow. FA_CHARGE_VORLAGE below maps to
        /// USER_ChargePalVorlage, not to a name containing FA.
        /// </summary>
        public const string FA_LETZTES_MHD = "USER_FALetztesMHD";
        public const string PPS_UEBERNAHME_CHARGE_IN_FERTIGARTIKEL = "USER_UebernahmeChargeInFertigartikel";
        public const string FA_CHARGE_VORLAGE = "USER_ChargePalVorlage";
        /// <summary>
        /// The CHARGEN_ constants start here. Their field names carry no Charge prefix, for example
        /// USER_IstInaktiv.
        /// </summary>
        public const string CHARGEN_IST_INAKTIV = "USER_IstInaktiv";
        public const string CHARGEN_SCHICHTID = "USER_SchichtID";
        public const string CHARGEN_SCHICHTNUMMER = "USER_Schichtnummer";
        /// <summary>
        /// FAID maps to the field USER_FaBelID.
        /// </summary>
        public const string CHARGEN_FAID = "USER_FaBelID";
        public const string CHARGEN_MASCHINENNR = "USER_MaschinenNr";
        public const string CHARGEN_ERSTELLT_DATUM = "USER_ErstelltDatum";
        public const string CHARGEN_FREIGABE = "USER_IstFreigegeben";
        public const string CHARGEN_FREIGABE_DATUM = "USER_Freigabedatum";
        public const string CHARGEN_FREIGEGEBEN_VON = "USER_FreigegebenVon";
        public const string CHARGEN_SPERRGRUND = "USER_Sperrgrund";
        public const string CHARGEN_CHARGE_EXTERN = "USER_ChargeExtern";
        public const string CHARGEN_CHARGE_EXTERN_BEMERKUNG = "USER_ChargeExternBemerkung";
        public const string CHARGEN_KOSTENSTELLE = "USER_Kostenstelle";
        public const string CHARGEN_KOSTENTRAEGER = "USER_Kostentraeger";
        public const string CHARGEN_PROBENPALETTE = "USER_Probenpalette";
        /// <summary>
        /// Delivery dates exist for three stages only, while the ARTIKEL_VERWEILDAUER_ constants
        /// also include ENDVERBRAUCHER.
        /// </summary>
        public const string CHARGEN_AUSLIEFERTERMIN_HERSTELLER = "USER_AuslieferterminHersteller";
        public const string CHARGEN_AUSLIEFERTERMIN_ZENTRALLAGER = "USER_AuslieferterminZentrallager";
        public const string CHARGEN_AUSLIEFERTERMIN_VERKAUFSSTELLE = "USER_AuslieferterminVerkaufsstelle";
    }
}
