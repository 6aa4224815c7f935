/*
 * Defines numeric setting IDs, document and proposal states, position kinds and a one-method cache
 * reset contract for the data layer. The setting IDs are plain int constants, while the enums fix
 * the numeric values each member carries, some of them backed by short. Nothing here holds state
 * or runs logic.
 */
namespace belnetor.MdeNext.Data
{
    /// <summary>
    /// Numeric IDs of device settings. Values above 10000 are kept apart from the small ones.
    /// </summary>
    public class Eigenschaften
    {
        /// <summary>
        /// For every n, at most one of n and 10000 + n is defined, e.g. 10002 exists and 2 does
        /// not, so id % 10000 never maps two IDs to the same number. Within 1 to 99, the numbers
        /// 13, 26, 30, 35, 77, 82, 87, 88 and 97 are used by neither range.
        /// </summary>
        public const int IstFertigungsauftragIDPruefen = 1;

        public const int IstFertigungsauftragPositionArtikelPruefen = 10002;

        public const int VergleichIstMengeMitFertigungsmenge = 10003;

        public const int MitColli = 4;

        public const int IstFertigungsauftragPositionenRessourcePruefen = 10005;

        public const int IstFertigungsauftragPositionenRessourceMengePruefen = 10006;

        public const int IstMischpaletteAufloesen = 10007;

        public const int ReservierungPruefen = 10008;

        public const int IstEanAnlegen = 9;

        public const int MitGRAI = 10;

        public const int MitSollBelegeDetailsVorschau = 11;

        public const int MitSollBelegPositionenDetailsVorschau = 12;

        public const int MitArtikelAustausch = 14;

        public const int MitMischpaletteErstellen = 15;

        public const int IstUeberUnterLieferungPruefen = 16;

        public const int MitSollmengeVorschlag = 17;

        public const int MitMeldungBelegschpeichernVorschlag = 18;

        public const int Lagerplatzfortfuehren = 10019;

        public const int IstArtikelZuNVEPruefen = 20;

        public const int IstArtikelZuProduktionPruefen = 21;

        public const int BuchungAusSperrlager = 10022;

        public const int RestlaufzeitPruefen = 10023;

        public const int VeZuUnverarbeitetenBelegenPruefen = 10024;

        public const int IstNullMengenErlaubt = 10025;

        public const int VorschlagSollPosition = 10027;

        public const int InitialerLagerplatz = 10028;

        public const int MitManuelleChargenAuswahlDialog = 29;

        public const int VeZuFertigungsauftragReservierungPruefen = 31;

        public const int IstVeInZiellagerplatzFormZulassieg = 10032;

        public const int MitPPSSollChargePruefung = 33;

        public const int MitVorgangsPalettenLagerPlatzauskunft = 34;

        public const int MitFAChargenReservierungPruefen = 36;

        public const int ArtikelMitSeriennummernSuche = 37;

        public const int VerboteneLagerorte = 10038;

        public const int IstZaehlerstand = 39;

        public const int MitDialogPositionMemo = 40;

        public const int MaxAnzahlArtikelProLagerplatz = 41;

        public const int IstMeldungUnverarbeiteBelegeMDEGeraet = 42;

        public const int MitPositionReferenzZuordnung = 43;

        public const int MitPruefBestandAufZielLager = 44;

        public const int BelegPositionFeldAnzeigeUnterBezeichnung2 = 45;

        public const int ArtikelStammFeldAnzeigeUnterBezeichnung2 = 46;

        public const int IstPositionAutoInit = 10047;

        public const int OnlineKommissionierungZielPaletteErforderlich = 10048;

        public const int FertigungsauftragIDAbfrageModus = 49;

        public const int IstBelegPositionChargenAnzeigeUnterBezeichnung2 = 50;

        public const int VeReservierungPruefen = 51;

        public const int MitPalettenbestandPruefen = 52;

        public const int MitLagerplatzauskunft = 53;

        public const int ArtikelEtikettenAusMDEPosition = 54;

        public const int SelektionSollBelegeZusatzFilter = 55;

        public const int LagerplatzSucheSpalte = 56;

        public const int IstArtikelHauptLPInZielLPAnzeigen = 10057;

        public const int MitHauptlagerGegenZiellagerPruefen = 58;

        public const int GescanntePositionenIgnorieren = 10059;

        public const int MengenvorschlagAusFaBelegPosition = 60;

        public const int MaterialrueckmeldungPruefen = 61;

        public const int VerboteneZilelLagerorte = 10062;

        public const int MitELBELORChargenAuspraegungID = 63;

        public const int SpeichernArtikelInWaageProtokoll = 64;

        public const int UeberlieferungChargenreservierungZulaessig = 65;

        public const int PositionBeibehaltenModus = 66;

        public const int ActivityLogIpUndPort = 67;

        public const int AbfragePhysikGroessenVE = 10068;

        public const int PruefenFieldInArtikelStammBeiArtikelInit = 69;

        /// <summary>
        /// This is a consecutive block from 10070 to 10074 whose members share the IstZeiterfassung
        /// prefix.
        /// </summary>
        public const int IstZeiterfassungMengeGesperrt = 10070;

        public const int IstZeiterfassungGutmengeGesperrt = 10071;

        public const int IstZeiterfassungGesamtzeitGesperrt = 10072;

        public const int IstZeiterfassungZeitStartGesperrt = 10073;

        public const int IstZeiterfassungZeitEndeGesperrt = 10074;

        public const int GrundlageIdZuAltestesVerfalsdatum = 75;

        public const int MitVerwendungSollchargeOhnePruefung = 76;

        public const int FAZuUnverarbeitetenBelegenPruefen = 78;

        public const int IstArtikelSplit = 10079;

        public const int MitPalettenlagerInZiellLagerPruefen = 80;

        public const int SollBelegSuche = 81;

        public const int BelegkopfAutomatischSchpeichernOhnePositionen = 83;

        public const int MitLagerBestandSollChargenAnzeigeDialog = 84;

        public const int EinzeigeBelegMemo = 10085;

        public const int IstBelegAutoSpeichernBeiMaxAnzahlPositionen = 10086;

        public const int PruefungAeltestesVerfallsdatumAusgeschlosseneLagerorte = 89;

        public const int ChargeFormPositionCursor = 90;

        public const int IstInVEEndeExistierendeNVEnotwendig = 91;

        public const int IstPPSZeitErfassungMitarbeiterBeibehalten = 10092;

        public const int ArtikelLagerfuehrungPruefenModus = 10093;

        public const int VorschlagExterneChargeAusLetztePosition = 10094;

        public const int VorschlagChargeAusLetztePosition = 10095;

        public const int VorschlagChargenAnalysenAusLetztePosition = 96;

        public const int SpeichernScanZeitenInMdeBeleg = 10098;

        public const int InventurLeerLagerplatzValidationMode = 10099;

        /// <summary>
        /// The IDs 10100 to 10103 are the only ones above 10099, so here the number after the
        /// offset has three digits.
        /// </summary>
        public const int SortierungSollbeleg = 10100;

        public const int SortierungSollbelegPositionen = 10101;

        public const int ArtikelInaktivPruefenModus = 10102;

        public const int BarcodeParserAIToIgnore = 10103;
    }


    /// <summary>
    /// Unknown is 0, so an unset or default BelegStatus reads as Unknown rather than as any
    /// processing state.
    /// </summary>
    public enum BelegStatus
    {
        Unknown = 0,
        NichtVerarbeitet = 1,
        Verarbeitet = 2,
        Error = 3,
        NotUploaded = 4
    }

    /// <summary>
    /// The four single bits can be combined, e.g. Scaned | SollRest = 3, and all four together give
    /// 15. MaxMengeMdeBelegart is -1, which has every bit set in two's complement, so HasFlag on it
    /// is true for any flag, and it equals no combination of the four.
    /// </summary>
    [Flags]
    public enum MengeVorschlagMode
    {
        MaxMengeMdeBelegart = -1,
        None = 0x0,
        Scaned = 0x1,
        SollRest = 0x2,
        Lagerbestand = 0x4,
        ArtikelConfig = 0x8
    }

    /// <summary>
    /// It is backed by short, with None, Beleg and Position as 0, 1 and 2, so the default is None.
    /// </summary>
    public enum SollBelegSperrMode : short
    {
        None,
        Beleg,
        Position
    }

    /// <summary>
    /// The default value 0 is None, and Save and SaveAndDone are 1 and 2.
    /// </summary>
    public enum SollBelegUpdateMode
    {
        None,
        Save,
        SaveAndDone
    }

    /// <summary>
    /// NoMessage is 0 and thus the default, and the rest follow as 1 to 5 in declaration order.
    /// </summary>
    public enum ValidationMessageType
    {
        NoMessage,
        Confirmation,
        Error,
        Info,
        Success,
        Ok
    }

    public interface IResetCache
    {
        void Reset();
    }

    /// <summary>
    /// The values are not contiguous: NichtAufloesen is 0 and Aufloesen1 is 1, Aufloesen is 3, and
    /// UserDecision and LastKind continue implicitly as 4 and 5, so 2 maps to no member.
    /// </summary>
    public enum PalInPalMode : short
    {
        NichtAufloesen,
        Aufloesen1 = 1,
        Aufloesen = 3,
        UserDecision,
        LastKind
    }

    /// <summary>
    /// It is backed by short, and Nie, Question and Force are 0, 1 and 2, so a default value is
    /// Nie.
    /// </summary>
    public enum AutoAnmeldungModusEnum : short
    {
        Nie,
        Question,
        Force
    }

    /// <summary>
    /// Explicit values 0 to 3 keep the numbers independent of member order.
    /// </summary>
    public enum FavoritTyp : short
    {
        Belegart = 0,
        Lagerplatz = 1,
        KommissionierungEnde = 2,
        VerbundEnde = 3
    }

    /// <summary>
    /// The values sit in bands: -99, then 0 to 6, 1000 to 1003, 2001, and 3001 to 3002. A
    /// default(MdePositionsType) is Titel (0), not NichtDefiniert.
    /// </summary>
    public enum MdePositionsType : short
    {

        NichtDefiniert = -99,
        
        Titel = 0,
        Artikel = 1,
        Zwischensumme = 2,
        Text = 3,
        Alternativ = 4,
        AnzahlungFuerLeistung = 5,
        AnzahlungOhneLeistung = 6,
        
        Palette = 1000,
        KommissionierungStart = 1001,
        KommissionierungEnde = 1002,
        VerbundEnde = 1003,

        InventurLeerLagerplatz = 2001,

        OnlineProduktionStart = 3001,
        OnlineProduktionEnde = 3002
    }
}
