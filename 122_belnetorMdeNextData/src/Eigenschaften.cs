/*
 * Shared numeric constants and enums of the MDE data layer. Eigenschaften and
 * MandantenEigenschaften hold setting ids as int constants. Most enums pin explicit numbers and
 * add alias members that share a value with a main member, so older names parse to the same state.
 * Because aliases share values, a switch may list only one of them per value: two case labels with
 * equal constants do not compile. Enum.ToString on such a value returns one of the names, and
 * which one is not defined.
 */
using System;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// Ids of settings. Every constant here has a different value, so each id names one setting. As
    /// C# constants, their values are compiled into the calling assemblies, so changing one
    /// requires rebuilding those callers.
    /// </summary>
    public static class Eigenschaften
    {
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
        public const int VerboteneEntnahmeLagerorte = 10038;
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
        public const int VerboteneZiellLagerorte = 10062;
        public const int MitELBELORChargenAuspraegungID = 63;
        public const int SpeichernArtikelInWaageProtokoll = 64;
        public const int UeberlieferungChargenreservierungZulaessig = 65;
        public const int PositionBeibehaltenModus = 66;
        public const int ActivityLogIpUndPort = 67;
        public const int AbfragePhysikGroessenVE = 10068;
        public const int PruefenFieldInArtikelStammBeiArtikelInit = 69;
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
        public const int AnzeigeBelegMemo = 10085;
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
        public const int SortierungSollbeleg = 10100;
        public const int SortierungSollbelegPositionen = 10101;
        public const int ArtikelInaktivPruefenModus = 10102;
        public const int BarcodeParserAIToIgnore = 10103;
        public const int ChangeMengeartInMdeBelegPosition = 10104;
        public const int MdeBelegSpeichernFrageMode = 10105;
        public const int WarenkorbAutomatischOeffnenMode = 10106;
        public const int BuchungInSperrlager = 10107;
        public const int VorschlagLadungstraegerAusLetztePosition = 10108;
        public const int WegeOptimierungPrioritaet = 10109;
        public const int WegeOptimierungMengenGrenzen = 10110;

    }


   /// <summary>
   /// The values 0 to 4 are explicit. NotSet, Neu and Fehler are the same numbers as Unknown,
   /// NichtVerarbeitet and Error, so Enum.Parse of any of these names yields the main member.
   /// </summary>
   public enum BelegStatus
    {       
        Unknown = 0,
        NichtVerarbeitet = 1,
        Verarbeitet = 2,
        Error = 3,
        NotUploaded = 4,
        // names the app uses for the same states
        NotSet = Unknown,
        Neu = NichtVerarbeitet,
        Fehler = Error
    }

    /// <summary>
    /// A bit set with one sentinel. The single-bit members can be OR-ed together, for example
    /// Scaned | Lagerbestand = 5.
    /// </summary>
    [Flags]
    public enum MengeVorschlagMode
    {
        /// <summary>
        /// -1 has every bit set, so HasFlag of any member on this value is true. Compare it with ==
        /// before testing bits.
        /// </summary>
        MaxMengeMdeBelegart = -1,
        None = 0x0,
        Scaned = 0x1,
        SollRest = 0x2,
        Lagerbestand = 0x4,
        ArtikelConfig = 0x8,
        // Belegart bit: no batch suggestion when the one batch in stock is the same
        DontSuggestSameCharge = 0x10,
        // suggestion source: quantity of the production order
        FA_Menge = 0x20,
        // names the app uses for the same modes and suggestion sources
        Unset = None,
        Manuell = None,
        SuggestedMaxMenge = MaxMengeMdeBelegart,
        Mengenwert = MaxMengeMdeBelegart,
        ScanedMenge = Scaned,
        Scann = Scaned,
        SollRestMenge = SollRest,
        Restmenge = SollRest,
        SuggestedLagerbestandKomm = Lagerbestand,
        Platzbestand = Lagerbestand,
        SuggestedArtikelConfigKomm = ArtikelConfig,
        MengeArtikeliste = ArtikelConfig,
        Artikel = ArtikelConfig
    }
    /// <summary>
    /// Explicit values 0 to 6 keep stored numbers stable if the members are reordered.
    /// </summary>
    public enum RestlaufzeitMode
    {
        None = 0,
        Verfallsdatum = 1,
        VerweildauerHersteller = 2,
        VerweildauerZentrallager = 3,
        VerweildauerVerkaufsstelle = 4,
        VerweildauerEndverbraucher = 5,
        Kundenspezifisch = 6
    }

    /// <summary>
    /// Artikelnummer and ArtikelnummerEANGTIN are both 4, so either name parses to Artikel.
    /// </summary>
    public enum ScanField
    {
        Lagerplatz = 0,
        VeNummer = 1,
        Menge = 2,
        Colli = 3,
        Artikel = 4,
        // names the app uses for the same fields
        LagerplatzExtra = Lagerplatz,
        VENummer = VeNummer,
        Artikelnummer = Artikel,
        ArtikelnummerEANGTIN = Artikel
    }

    /// <summary>
    /// The implicit values are None 0, Beleg 1 and Position 2. ModeBeleg and ModePosition reuse 1
    /// and 2.
    /// </summary>
    public enum SollBelegSperrMode : short
    {
        None,
        Beleg,
        Position,
        ModeBeleg = Beleg,
        ModePosition = Position
    }

    /// <summary>
    /// Save is 1 and SaveAndDone is 2, while Cancelled is pinned to -1 apart from the implicit 0 to
    /// 2.
    /// </summary>
    public enum SollBelegUpdateMode
    {
        None,
        Save,
        SaveAndDone,
        // the user cancelled the save: never sent to the server
        Cancelled = -1,
        // names the app uses for the same modes
        NoUpdate = None,
        Update = Save,
        Auto = Save,
        SaveAndGo = SaveAndDone,
        Abort = Cancelled
    }

    /// <summary>
    /// The implicit numbers run NoMessage 0, Confirmation 1, Error 2, Info 3, Success 4, Ok 5, Hint
    /// 6 and Cancel 7. SUCCESS, Information and None equal Ok (5), not Success (4), while Warning
    /// and WARNING equal Info (3).
    /// </summary>
    public enum ValidationMessageType
    {
        NoMessage,
        Confirmation,
        Error,
        Info,
        Success,
        // the check passed (the server's validators answer Ok)
        Ok,
        Hint,
        Cancel,
        // names the app's validators, workflow steps and server events use
        None = Ok,
        Valid = Ok,
        SUCCESS = Ok,
        Information = Ok,
        Confirm = Confirmation,
        Ask = Confirmation,
        Question = Confirmation,
        ERROR = Error,
        Warning = Info,
        WARNING = Info
    }


    /// <summary>
    /// The implicit values run Default 0, AutoSaveIfRequired 1, OnlineKommissionierung 2 and
    /// FullfilledSollbeleg 3. Inserting a member before FullfilledSollbeleg would shift its number.
    /// </summary>
    public enum BelegSaveMode
    {
        Default,
        AutoSaveIfRequired,
        OnlineKommissionierung,
        // the target document is fulfilled by this save
        FullfilledSollbeleg,
        // names the app uses: saved by the user, saved on reaching the position limit, end of
        // online picking
        Saving = Default,
        NewPosition = AutoSaveIfRequired,
        KommVerbundEnde = OnlineKommissionierung,
    }


    /// <summary>
    /// The implicit values run 0 to 4 in the order listed, so new members belong at the end to keep
    /// stored numbers valid.
    /// </summary>
    public enum BelegSaveMessageMode
    {
        Default,
        SaveQuestion,
        SaveAndDoneQuestion,
        SaveNoQuestion,
        SaveAndDoneNoQuestion
    }

    /// <summary>
    /// Two alias sets map onto the same five numbers 0 to 4. Locked and Fehlerhaft, for example,
    /// differ because they are 1 and 2.
    /// </summary>
    public enum FreigabeStatus
    {
        Unbekannt = 0,
        Gesperrt = 1,
        Unbeprobt = 2,
        Freigegeben = 3,
        Sonderfreigabe = 4,
        // names the app uses for the same states of batches
        NotAssigned = Unbekannt,
        Locked = Gesperrt,
        Sample = Unbeprobt,
        Free = Freigegeben,
        Shop = Sonderfreigabe,
        // names of the same numbers for pallets and serial numbers
        Undefiniert = Unbekannt,
        Fehlerhaft = Unbeprobt,
        Geprueft = Freigegeben,
        Retoure = Sonderfreigabe,
    }


    /// <summary>
    /// Short-backed, so the values stored in the database must lie in the short range. Each of the
    /// three aliases takes one of the values 1 to 3.
    /// </summary>
    public enum OnlineKommNveRequiredMode: short
    {
        Default = 0,
        RequiredWarning = 1,
        RequiredError = 2,
        AutoSubmit = 3,
        // names the app uses for the same modes
        RequiredForOnCommitKopfaktion = RequiredWarning,
        RequiredForBuchungAndOnCommitKopfaktion = RequiredError,
        AutoCreateNve = AutoSubmit
    }

    /// <summary>
    /// The member numbers 1 to 4 match FreigabeStatus Gesperrt to Sonderfreigabe, so casting
    /// between the two enums keeps the number.
    /// </summary>
    [Flags]
    public enum ZulassigeFreigabeStatus
    {
        None = 0,
        Gespert = 1,
        Unbeprobt = 2,
        Freigegeben = 3,
        Sonderfreigabe = 4,
    }


    public interface IResetCache
    {
        void Reset();
    }

    /// <summary>
    /// Each ...OnStartEnd value is its ...OnStart counterpart plus 3, for example
    /// SollPosByRessListeOnStart 2 and SollPosByRessListeOnStartEnd 5.
    /// </summary>
    public enum OnlineProduktionModus : short
    {
        None = 0,
        SollPosByMdePosStuecklisteOnStart = 1,
        SollPosByRessListeOnStart = 2,
        SollPosByEveryArticleOnStart = 3,
        SollPosByMdePosStuecklisteOnStartEnd = 4,
        SollPosByRessListeOnStartEnd = 5,
        SollPosByEveryArticleOnStartEnd = 6,
        SollPosManuelStartEnd = 7,
        OnlineMitSollBeleg = 8,
        OnlineMitSollBelegAuswahl = 9,
        // names the app uses for the same modes
        Disabled = None,
        NonOnline = None,
        // started by hand, no virtual target document at the start
        StartWithoutVirtuellbeleg = SollPosManuelStartEnd,
        Zieht = SollPosManuelStartEnd
    }


    /// <summary>
    /// Only Aufloesen is pinned, to 3. The members after it count on from there, so UserDecision is
    /// 4 and LastKind is 5, while NichtAufloesen stays 0.
    /// </summary>
    public enum PalInPalMode : short
    {
        NichtAufloesen,
        Aufloesen = 3,
        UserDecision,
        LastKind
    }


    /// <summary>
    /// The implicit values are Never 0, Standard 1, Always 2 and Auto 3.
    /// </summary>
    public enum RequestConfigMode : short
    {
        Never,
        Standard,
        Always,
        Auto
    }


    /// <summary>
    /// A bit set in which Lieferung | Ruecklieferung = 3 means both. Test single bits with &amp; or
    /// HasFlag rather than ==.
    /// </summary>
    [Flags]
    public enum LadungstraegerAbfrageModus : short
    {
        None = 0,
        Lieferung = 1,
        Ruecklieferung = 2
    }

    /// <summary>
    /// As a bit set, Artikel | Menge = 3 asks for both.
    /// </summary>
    [Flags]
    public enum LadungstraegerAbfrageModusPosition : short
    {
        None = 0,
        Artikel = 1,
        Menge = 2
    }


    /// <summary>
    /// MDE and Beleg reuse 1 and 2, so Lieferung and MDE are the same stored value.
    /// </summary>
    public enum LadungstraegerVerursacher : short
    {
        Automatisch = 0,
        Lieferung = 1,
        Ruecklieferung = 2,
        // names the app uses: taken over from the device / given back against the document
        MDE = Lieferung,
        Beleg = Ruecklieferung,
    }


    /// <summary>
    /// The implicit values are None 0, Verweildauer 1 and Restlaufzeit 2.
    /// </summary>
    public enum VerweildauerModus
    {
        None,
        Verweildauer,
        Restlaufzeit
    }


    /// <summary>
    /// A separate id space from Eigenschaften, holding one constant.
    /// </summary>
    public static class MandantenEigenschaften 
    { 
        public const int AnzahlSpaltenKachelnAnzeigeGruppen = 250200497;
    }


    /// <summary>
    /// The implicit values are Nie 0, Question 1 and Force 2, and Deactivated and Confirmation
    /// alias the first two.
    /// </summary>
    public enum AutoAnmeldungModusEnum : short
    {
        Nie,
        Question,
        Force,
        Deactivated = Nie,
        Confirmation = Question
    }


    /// <summary>
    /// Three aliases share the value 2, and two share 0.
    /// </summary>
    public enum MultiBelegMode : short
    {
        None = 0,
        MultiBelegart = 1,
        MultiBeleg = 2,
        // names the builders use: one document only; next document without taking over the
        // previous one; next document taking over the previous recipient / order
        Aus = None,
        SingleBeleg = None,
        KeinBelegUebernehmen = MultiBelegart,
        Automatisch = MultiBeleg,
        KeepFertigungsauftrag = MultiBeleg,
        NurLetzterBeleglager = MultiBeleg
    }


    /// <summary>
    /// A bit set in which 3 opens on start and after each position. The enum shares its name with a
    /// constant in Eigenschaften, so references to it must be qualified.
    /// </summary>
    [Flags]
    public enum WarenkorbAutomatischOeffnenMode : short
    {
        None = 0,
        OnStart = 1,
        AfterPosition = 2
    }


    /// <summary>
    /// The values are powers of two but not marked [Flags], so ToString of an OR-ed value such as 5
    /// yields the digits rather than names.
    /// </summary>
    public enum UserFieldAnzeigeModus
    {
        Default = 1,
        EmpfaengerArtikelnummer = 2,
        SubmitMenge = 4,
        Manual = 8,
        // names the app uses: header, recipient entry, position entry, manual capture
        Kopf = Default,
        BelegKopf = Default,
        Eingabe = EmpfaengerArtikelnummer,
        Position = SubmitMenge,
        PositionFuellen = SubmitMenge,
        PositionsEingabe = EmpfaengerArtikelnummer,
        ManuelleErfassung = Manual
    } 

    /// <summary>
    /// The numbering starts at 1, so default(BelegBereich) is 0, which has no name.
    /// </summary>
    public enum BelegBereich : short
    {
        EK = 1,
        VK = 2,
        Lager = 3,
        Produktion = 4,
        Ettiketierung = 5,
        Etikettierung = Ettiketierung,
        Einkauf = EK,
        Verkauf = VK,
        Sonderbelege = 6,
        QS = 7,
        BDE = 8,
    }


    /// <summary>
    /// Three aliases share 0, and the other two map onto 2 and 3.
    /// </summary>
    public enum FavoritTyp : short
    {
        Belegart = 0,
        Lagerplatz = 1,
        KommissionierungEnde = 2,
        VerbundEnde = 3,
        // names the app uses for the same kinds
        MdeBelegart = Belegart,
        User = Belegart,
        VeFavoritenKommissionierung = KommissionierungEnde,
        VeFavoritenEinlagerung = VerbundEnde
    }


    /// <summary>
    /// ARTICLE and LastPosition are 1, while LASTPOSITION and LastBeleg are 2. Names differing only
    /// in case carry different values.
    /// </summary>
    public enum VorschlagValuesLastPositionMode
    {
        None = 0,
        LastPositionArtikelSame = 1,
        LastPositionArtikelAny = 2,
        // names the app uses for the same modes
        AUS = None,
        ARTICLE = LastPositionArtikelSame,
        LastPosition = LastPositionArtikelSame,
        LASTPOSITION = LastPositionArtikelAny,
        LastBeleg = LastPositionArtikelAny,
    }

    /// <summary>
    /// Values are grouped by range: 0 to 6 for document lines, 1000 to 1004 for pallet and picking
    /// entries, 2001 for inventory and 3001 to 3002 for online production.
    /// </summary>
    public enum MdePositionsType : short
    {

        /// <summary>
        /// -99 lies outside every group, marking a type that is not set.
        /// </summary>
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
        OnlineProduktionEnde = 3002,

        /// <summary>
        /// Listed last but numbered 1004, so it belongs to the 1000 range.
        /// </summary>
        VerbundPosition = 1004,

        // names the app uses for the same kinds
        Daten = Artikel,
        Normal = Artikel,
        Begin = Palette,
        Start = KommissionierungStart,
        Kommissionierposition = KommissionierungEnde,
        KommissionierPosition = KommissionierungEnde,
        PosVbEnde = VerbundEnde,
        Einlagerposition = VerbundEnde,
        InventurLerrLagerplatz = InventurLeerLagerplatz,
        ZIELPLATZ = InventurLeerLagerplatz,
        Inventur = InventurLeerLagerplatz,
        OnlineProduktionKopf = OnlineProduktionStart,
        BelAufN = OnlineProduktionStart,
        OnlineProduktionEnd = OnlineProduktionEnde
    }
}
