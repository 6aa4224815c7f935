namespace belnetor.Mde
{
    /// <summary>
    /// None is -1, outside the real range 0..1. The default value of this type is therefore
    /// Einzelversand, not None.
    /// </summary>
    public enum MdeVersendungsart : short
    {
        None = -1,
        Einzelversand = 0,
        Sammelversand = 1
    }

    public static class Constants
    {
        public const string ArbeitsplaetzeAlle = "<alle>";

        /// <summary>
        /// The parentheses have no effect, and the value is still a compile-time constant. Callers
        /// compiled against it embed the literal, so changing it needs those callers rebuilt.
        /// </summary>
        public const string PpsGesamtRmOhneUnterbaugruppen = ("GF1");

        public const string PpsGesamtRmMitUnterbaugruppen = ("GF2");

        /// <summary>
        /// This holds exactly the same text as CreateNewSeriennummerName. A value compared against
        /// either constant matches both, so the two cases cannot be told apart by value alone.
        /// </summary>
        public const string CreateNewChargeName = "<automatisch";

        public const string CreateNewSeriennummerName = "<automatisch";

        public const string SourceMdeBelegKey = ("SourceMdeBeleg");
    }

    /// <summary>
    /// default(TableMode) is Standard (0), not None (-1). A field that was never set reads as
    /// Standard.
    /// </summary>
    public enum TableMode : short
    {
        None = -1,
        Standard = 0,
        Default = Standard,
        Archiv = 1,
        Historie = 2,
        // names of 074: the MDE (standard) tables; a document saved again under new keys / added
        Mde = Standard,
        NewKeys = Standard,
        Add = Standard,
        // names of 078 (SollBelegeHandler): the document as captured / its history
        Blank = Standard,
        History = Historie,
        // name of the MDE jobs (076): no copy before deleting
        All = None,
        // names of 077: the live tables a document is read from; the archive copy before deleting
        InUse = Standard,
        Archive = Archiv
    }

    public static class UserFields
    {
        /// <summary>
        /// Belegkopf
        /// </summary>
        public const string BelegEKLieferschein = "USER_Lieferschein";

        public const string BelegReferenznummer = "USER_Referenznummer";
        public const string Versandart = "USER_Versand";
        public const string BelegMdeErfasser = "USER_MdeErfasser";
        public const string BelegStandort = "USER_Standort";
        public const string BelegMdeKommissionierStatus = "USER_MdeKommissionierStatus";
        public const string BelegVersanddrucker = "USER_Versanddrucker";
        public const string BelPosReferenzBelPosId = "USER_ReferenzBelPosID";
    }

    public enum MdeInventurTyp : short
    {
        /// <summary>
        /// All (-1) and None (0) are not real inventory types. A filter that uses All must handle
        /// it before comparing against the remaining values.
        /// </summary>
        All = -1,

        None = 0,

        Permanent = 1,

        Stichtag = 2,
        StichtagRest = 3,

        // names of 074 (Inventur/InventurManager)
        UebernommeneAlt = None,
        PermanenteInventur = Permanent,
        AktuelleInventur = Stichtag,
        InventurRestbestandZumStichtag = StichtagRest
    }

    public enum MdeStuecklistenModes : short
    {
        MdeStuecklistenModeKeineStueckliste = 0,
        MdeStuecklistenModeOhneUnterbaugruppen = 1,
        MdeStuecklistenModePackstueck = 2,
        MdeStuecklistenModeMitUnterbaugruppen = 3,
    }

    public enum MdeStuecklistenTypen : short
    {
        MdeStuecklistenTypKeineStueckliste = 0,
        MdeStuecklistenTypProduktion = 1,
        MdeStuecklistenTypHandel = 2,
        MdeStuecklistenTypLeistung = 3,
        /// <summary>
        /// The values jump from 3 to 11. Any check over a range must list the members rather than
        /// assume they are contiguous.
        /// </summary>
        MdeStuecklistenTypPpsRessourcenliste = 11,
        // name of 074 (MdeBuildAbf: a bill of materials with sub positions)
        Stueckliste = MdeStuecklistenTypProduktion,
        // names of 078: plain line; production list (resource list: feedback, fixed parts list); head of a list;
        // trade list whose components all leave stock
        Keine = MdeStuecklistenTypKeineStueckliste,
        Fertigmeldung = MdeStuecklistenTypPpsRessourcenliste,
        Rigid = MdeStuecklistenTypProduktion,
        Kopf = MdeStuecklistenTypProduktion,
        AbgangAlleKomponenten = MdeStuecklistenTypHandel,
        // names of 077 (the tree view)
        KeineStuecklistern = MdeStuecklistenTypKeineStueckliste,
        Produktionsstueckliste = MdeStuecklistenTypProduktion,
        Handelsstueckliste = MdeStuecklistenTypHandel,
        PPSRessourcenliste = MdeStuecklistenTypPpsRessourcenliste
    }

    /// <summary>
    /// These are int identifiers, and they are neither contiguous nor declared in ascending order.
    /// For example, AutofreigabePPSModus (250200480) comes after 250200490, and several numbers
    /// such as 250200419 are absent. Each value must stay unique, because a duplicate would compile
    /// silently and make Enum.ToString return an arbitrary one of the names.
    /// </summary>
    public enum ManPropMde : int
    {
        /// <summary>
        /// VK Quellbelegart
        /// </summary>
        ZielBelegartVK = 250200412,

        BelegartVK = 250200413,

        /// <summary>
        /// EK Quellbelegart
        /// </summary>
        QuellBelegartenEK = 250200414,

        ZielBelegartEK = 250200415,
        BelegartEK = 250200416,

        FreizugebBelVK = 250200417,
        FreizugebBelMdeVK = 250200418,
        VkPreisExport = 250200420,
        Fuellzeichen = 250200421,
        SollbelegBeendenMeldung = 250200422,
        FreizugebBelEK = 250200423,
        FreizugebBelMdeEK = 250200424,

        LieferterminEK = 250200427,
        LieferterminVK = 250200428,

        AutofreigabeEK = 250200425,
        AutofreigabeVK = 250200426,
        /// <summary>
        /// QuellBelegart EK
        /// </summary>
        AutofreigabeEKZwichenbeleg = 250200431,
        /// <summary>
        /// ZielBelegart EK
        /// </summary>
        AutofreigabeEKZwichenbelegart = 250200432,
        /// <summary>
        /// QuellBelegart VK
        /// </summary>
        AutofreigabeVKZwichenbeleg = 250200434,
        /// <summary>
        /// ZielBelegart VK
        /// </summary>
        AutofreigabeVKZwichenbelegart = 250200435,
        AutofreigabeEKModus = 250200437,
        AutofreigabeEKDatenherkunft = 250200438,
        AutofreigabeEKLieferzeitraum = 250200440,

        AutofreigabeVKModus = 250200441,
        AutofreigabeVKDatenherkunft = 250200442,
        AutofreigabeVKLieferzeitraum = 250200444,

        SamelLieferantEK = 250200445,
        SammelKunde = 250200446,
        BeendetenSollbelegBehandeln = 250200449,

        EinzelpreisAktualisierenEK = 250200450,
        EinzelpreisAktualisierenVK = 250200451,
        // names of 074 (MdeBuildAbf: refresh prices from the master data)
        EkPreisStammdatenzugriff = EinzelpreisAktualisierenEK,
        VkPreisStammdatenzugriff = EinzelpreisAktualisierenVK,

        FreigabeVKMitLagerbestand = 250200452,

        NullPositionenLoeschenEK = 250200453,
        NullPositionenLoeschenVK = 250200454,
        // names of 074 (MdeBuildAbf.RemoveEmptyPositions: remove every empty position)
        EkUniversalimportBelegUebernehmen = NullPositionenLoeschenEK,
        VkUniversalimportBelegUebernehmen = NullPositionenLoeschenVK,

        BearbeiterEK = 250200455,
        BearbeiterVK = 250200456,
        // names of 074 (MdeBuildAbf)
        EkBelegBearbeiter = BearbeiterEK,
        VkBelegBearbeiter = BearbeiterVK,
        EkLieferterminBearbeiter = LieferterminEK,
        VkLieferterminBearbeiter = LieferterminVK,

        AutofreigabeEbeneEK = 250200457,
        AutofreigabeEbeneVK = 250200458,
        /// <summary>
        /// Zuschläge pro Vorgang
        /// </summary>
        ZuschlaegeProVorgangVK = 250200459,
        FreigabeStuecklistenAufloesen = 250200460,

        /// <summary>
        /// PPS Autofreigabe
        /// </summary>
        AutofreigabePps = 250200461,
        /// <summary>
        /// QuellBelegart PPS
        /// </summary>
        AutofreigabePpsZielbelegartMde = 250200463,
        SonderInventuren = 250200468,
        UeberlieferungVK = 250200469,
        /// <summary>
        /// Überlieferung %
        /// </summary>
        UeberlieferungVKProcent = 250200470,
        
        MdeBelegDrucker = 250200472,
        FreizugebBelVersandVK = 250200476,
        FreizugebBelMdeVersandVK = 250200477,
        /// <summary>
        /// Standard zugeordnete Versandartikel
        /// </summary>
        StandardArtikelVersandVK = 250200478,
        /// <summary>
        /// Freigabe-Menge in Verwendung statt restlich Bedarf beim
        /// Freizugeben von PPS
        /// </summary>
        AutofreigabePpsVerwendungFreigabeMenge = 250200479,

        /// <summary>
        /// PpsZeiterfassungScanModus
        /// </summary>
        ScanModusZeiterfassungAgAp = 250200481,
        FreigabePpsAutoUpdateAfterSave = 250200482,
        AutofreigabeModeVersandVK = 250200483,
        FreigabeEKDrucker = 250200484,
        FreigabeVKDrucker = 250200485,
        GeraetMandantFarbe = 250200488,
        GeraetMandantNameKurz = 250200489,
        FreigabeArtikelBezeichnung = 250200490,
        ZielbelegartPpsFremdfertigung = 250200493,
        AutofreigabePPSModus = 250200480,
        AutofreigabeEbenePPS = 250200473,
        AutofreigabePPSDatenherkunft = 250200475,
        AutofreigabePPSBedarfzeitraum = 250200471,
        /// <summary>
        /// Freigabe nur von bestimmten EK-Zwischenbeleg-Arten erlauben
        /// </summary>
        FreigabeEkQuellBearbeitungSperren = 250200494,
        /// <summary>
        /// Freigabe nur von bestimmten VK-Zwischenbeleg-Arten erlauben
        /// </summary>
        FreigabeVkQuellBearbeitungSperren = 250200495,
        /// <summary>
        /// Zuschläge pro Vorgang
        /// </summary>
        ZuschlaegeProVorgangEK = 250200496,

        /// <summary>
        /// Anzahl Spalten im Tab "Kacheln (Anzeigengruppe)"
        /// </summary>
        MdeGeraetAnzSpaltenKachelnAnzeigegruppe = 250200497,
    }

    /// <summary>
    /// No member has the value 0, which is the default of the type. Values 5 to 9 are unused too. A
    /// short cast to this type can therefore hold a number with no name, which Enum.IsDefined will
    /// report.
    /// </summary>
    public enum Druckbereich : short
    {
    	Einkauf = 1,
        Verkauf = 2,
        Lager = 3,
        Produktion = 4,
        VersandeinheitVerbund = 10,
        VersandeinheitSortenrein = 11,
        VersandeinheitMisch = 12,
        // names of 074 (Print/PrintHelper: production, parent / picking / mixed pallet)
        Pps = Produktion,
        Vaterpalette = VersandeinheitVerbund,
        KomPalette = VersandeinheitSortenrein,
        Mischpalette = VersandeinheitMisch,
        // name of 074 (MdeBuildAbf: shipping printer, step 7 label)
        EtiketteSchritt7Versand = Verkauf,
        // name of 078 (PalettenPrintEngine: picking pallet)
        Kommissionierpalette = VersandeinheitSortenrein
    }

    /// <summary>
    /// The sign carries meaning: negative values remove, 0 has no effect, and positive values
    /// create, continue or choose. Reusing a negative number for a new member would put it in the
    /// removing group.
    /// </summary>
    public enum PalInPalWirkung : short
    {
        EntfernenVater = -1,
        EntfernenKinder = -2,
        KeineWirkung = 0,
        Erzeugen = 1,
        Fortsetzen = 2,        
        Aufloesen = 3,
        VeAuswahlManuell = 4,
        VeAuswahlAuto = 5,
        PachfachKommissionierung = 6,
        ErzeugenNurMitOnlineKommissionierung = 7,
        // names of 078: plain (none) / pack into a new parent / separate / split parent and children / online picking
        Standard = KeineWirkung,
        Verpacken = Erzeugen,
        Trennung = EntfernenVater,
        PalInPalTrennen = EntfernenKinder,
        OnlinePicking = ErzeugenNurMitOnlineKommissionierung
    }

    /// <summary>
    /// This is an int enum with sparse values (1, 26, 40001 to 40003). The numbers are identifiers,
    /// not a range or a set of flags.
    /// </summary>
    public enum Eigenschaften : int
    {
        FertigungsauftragIDPruefen = 1,
        MdeOldPositionMengeNegieren = 26,
        PositionMengeNegieren = 40001,
        StuecklistePruefenVollstaendig = 40002,
        NullMengeInVerarbeitungAllowed = 40003,
    }

    public enum MdeBearbeiterMode : short
    {
        Beleg = 0,
        Geraet = 1,
        SteuerungByZielbelegart = 2,
        // names of 074 (MdeBuildAbf): taken from the reference document / from the device's capture / by the target document type
        LeerGemaessMandantenSetting = Beleg,
        NurIstbeleg = Geraet,
        ZielbelegartAbhaengig = SteuerungByZielbelegart
    }

    /// <summary>
    /// Beleg and Geraet have the same values as in MdeLieferterminMode. Casting between the two
    /// types keeps their meaning, but SteuerungByZielbelegart (2) exists only in
    /// MdeLieferterminMode.
    /// </summary>
    public enum MdeLieferterminModes : short
    {
        Beleg = 0
        , Geraet = 1
    }

    public enum MdeLieferterminMode : short
    {
        Beleg = 0
        , Geraet = 1
        , SteuerungByZielbelegart = 2
        // names of 074 (MdeBuildAbf): taken from the reference document / the device's document date / by the target document type
        , LeerGemaessMandantenSetting = Beleg
        , Belegdatum = Geraet
        , ZielbelegartAbhaengig = SteuerungByZielbelegart
    }

    public enum MdeBelegScanMode : short
    {
        /// <summary>
        /// Standard: kein MDE Zwischenbeleg, Mengen, Lager, Produktion, Allein
        /// </summary>
        Standard = 0,
        /// <summary>
        /// Online: wie Standard, aber mit Standort + WohinLagerplatz, Anlieferung/Kommissionier/Verpackungeinheit in Produktion wird sofort gebucht aller anderen Bereche wie Standard
        /// </summary>
        Online = 1,
        /// <summary>
        /// Parken: Agg Online/EK: Standort+Lagerplatz, kein MDE-Zwischenbeleg für alle anderen Belegarten
        /// </summary>
        Parken = 2
    }

    public enum MdePpsZeiterfassungScanModus : short
    {
        Arbeitsgang = 0,
        Arbeitsplatz = 1,
        // name of 074 (MdeBuildPpsMdeRueckmeldung): the scanned number is an operation
        ArbeitsgangAlsStandard = Arbeitsgang
    }

    public enum MdeSollbelegSperrModus : short
    {
        None = 0,
        Beleg = 1,
        Position = 2,
        // name of 074 (MdeBuildBase: lock the target positions by quantity)
        BelegMenge = Position
    }

    /// <summary>
    /// NichtDefiniert is -99, so default(MdePositionsType) is 0, which has no name. An
    /// uninitialised value is not NichtDefiniert.
    /// </summary>
    public enum MdePositionsType : short
    {
        NichtDefiniert = -99,
        Artikel = 1,
        Palette = 1000,
        KommissionierungStart = 1001,
        KommissionierungEnde = 1002,
        VerbundEnde = 1003,
        InventurEmptyLagerplatz = 2001,
        OnlineProduktionStart = 3001,
        OnlineProduktionEnde = 3002,
        // names of 074 (the builders): article positions, the empty bin of a count
        Artikelnummer = Artikel,
        Position = Artikel,
        EmptyPosition = InventurEmptyLagerplatz,
        // name of 074 (MdeBuildPpsGfm: the production order's reference number scanned as article line)
        PpsReferenzNummer = Artikel,
        // name of 062 (MDE labels)
        Artikelposition = Artikel,
        // names of 078: article lines (receipt, removal, production, factor, ERP document lines); the parent
        // of a compound and its target carrier (compound end); a pallet line, and a compound's target once it holds its new
        // pallet (SetPalette takes pallet lines only); compartment start/end
        Normal = Artikel,
        Wareneingang = Artikel,
        LagerOut = Artikel,
        PpsArtikel = Artikel,
        Faktor = Artikel,
        BelnetorBelegPosition = Artikel,
        BelnetorBelegPositionChanged = Artikel,
        MasterPal = Palette,
        Normal2Quittung = Palette,
        Vater = VerbundEnde,
        ZielLBPos = VerbundEnde,
        PackfachAnfang = KommissionierungStart,
        PackfachEnde = KommissionierungEnde,
        // names of 078 that VerbundCreator / OnlineProduktionPps tell apart from the lines above
        MasterPalZielLBPos = 1005,
        MasterBetrag = 1006,
        AutomatischeRm = 3003,
        // name of 077 (the tree view)
        InventurLeererLagerplatz = InventurEmptyLagerplatz
    }

    /// <summary>
    /// Value 1 is unused. A stored 1 casts to an unnamed member.
    /// </summary>
    public enum MdeBelegFreigabeEbene : short
    {
        Beleg = 0,
        Liefertermin = 2
    }

    public enum MdeBelegFreigabeHerkunft : short
    {
        None = 0,
        View = 1,
        Table = 2,
        // names of the MDE release (075): no source, a view, the auto-release table abaMdeAutoFreigabe
        Keine = None,
        Sicht = View,
        AutoFreigabe = Table
    }

    /// <summary>
    /// None is 0, so a value that was never set reads as None.
    /// </summary>
    public enum MdeBildTyp : short
    {
        None = 0,         
        Unterschrift = 1, 
    }

    /// <summary>
    /// The values are sparse (0, 1, 7, 4000, 4100). A new member must not reuse any of them.
    /// </summary>
    public enum MdeBildVerursacherTyp : short
    {
        Sonstiges = 0,    

        Lager = 1,
        Produktion = 7,   
        Verkauf = 4000,   
        Einkauf = 4100,   
        // names of 074 (images of sales / purchase documents)
        Verkaufsbeleg = Verkauf,
        Einkaufsbeleg = Einkauf,
        // names of 077 (AppLibShowPicture: the kind of a picture's sub id), values of their own
        MdeBelegPosition = 10,
        MdeBelegPositionCharge = 11,
        LGBewID = 12,
        RueckmeldungID = 13
    }

    /// <summary>
    /// The members are declared out of numeric order, with JaNein = 1 last. There is no 0, so the
    /// default of this type has no name.
    /// </summary>
    public enum ListFieldTyp : int
    {
        Ganzzahl = 3,
        AllgemeineZahl = 6,
        Datum = 7,
        Zeichenfolge = 8,
        JaNein = 1,
    }

    /// <summary>
    /// Each value from 4 to 6 equals its counterpart from 1 to 3 plus 3, with OnStartEnd in place
    /// of OnStart. For example, SollPosByRessListeOnStart = 2 and SollPosByRessListeOnStartEnd = 5.
    /// </summary>
    public enum MdeOnlineProduktionModus : short
    {
        None = 0,
        SollPosByMdePosStuecklisteOnStart = 1,
        SollPosByRessListeOnStart = 2,
        SollPosByEveryArticleOnStart = 3,
        SollPosByMdePosStuecklisteOnStartEnd = 4,
        SollPosByRessListeOnStartEnd = 5,
        SollPosByEveryArticleOnStartEnd = 6,
        // name of 074 (PrebilderPipelineFactory)
        KeineProduktion = None,
        // names of 078 (OnlineProduktionPps): material from the parts list / resource list / first component,
        // each on start, and the same on start and end
        Ma = SollPosByMdePosStuecklisteOnStart,
        Rml = SollPosByRessListeOnStart,
        Maql = SollPosByEveryArticleOnStart,
        MaSn = SollPosByMdePosStuecklisteOnStartEnd,
        RmlSn = SollPosByRessListeOnStartEnd,
        MaqlSn = SollPosByEveryArticleOnStartEnd,
    }

    public enum MdeKommissionierstatus : short
    {
        None = 0,
        InBearbeitung = 1,
        Abgeschlossen = 2,
        // names of 074/075/077 (picking status of the target document): prepared / released / continued by
        // the device (today or next day) / complete, ended / deleted
        Predefined = None,
        Freigegeben = None,
        Geloescht = None,
        PersonalisiertMitFortsetzen = InBearbeitung,
        ErstellungNächsterTag = InBearbeitung,
        Komplett = Abgeschlossen,
        Beendet = Abgeschlossen
    }

    /// <summary>
    /// This is int, unlike most enums here. Freigeben is -1, so the default 0 means NichtFreigeben.
    /// </summary>
    public enum MdeFreigabeModusArtikel : int
    {
        Freigeben = -1,
    	NichtFreigeben = 0,
    	NichtFreigebenInZielbelegEinfuegenMengeByVorPos = 1,
    	NichtFreigebenInZielbelegEinfuegenMengeByReferenzPos = 2,
        // names of 074 (MdeBuildAbf: open process quantity / quantity by the reference document)
        Lagerarchiv1 = NichtFreigebenInZielbelegEinfuegenMengeByVorPos,
        Lagerarchiv2 = NichtFreigebenInZielbelegEinfuegenMengeByReferenzPos,
    }

    /// <summary>
    /// The values start at 1, so the default 0 has no name.
    /// </summary>
    public enum MdeFolgeBelegSaveMode : short
    {
        SourceBelegToIstBeleg = 1,
        VorbereiteterBelegToIstBeleg = 2,
        SourceBelegToSollBeleg = 3,
        VorbereiteterBelegToSollBeleg = 4,
        SourceBelegToSollBelegWithAllDetails = 5,
        VorbereiteterBelegToSollBelegWithAllDetails = 6,
        // name of 074 (MdeBuildBase: the default)
        OwnTransaction = SourceBelegToIstBeleg
    }

    /// <summary>
    /// SollbelegProTag (3) follows Sollbeleg (2). Code that compares with &gt;= Sollbeleg treats
    /// both the same way.
    /// </summary>
    public enum MdeZielbelegFortsetzenModus : short
    {
        None = 0,
        Vorgang = 1,
        Sollbeleg = 2,
        SollbelegProTag = 3,
        // names of 074 (BuildAbfData.GetZielBelegId: always a new document / continue the process's document /
        // collect into the documents made from the target document, per day)
        Neu = None,
        Neuanlage = None,
        NeuerBeleg = None,
        Fortsetzen = Vorgang,
        Sammeln = Sollbeleg,
        SammelnDatumAbgleich = SollbelegProTag,
        // name of 074 (MdeBuildAbf: remainder list of the target document)
        Resteliste = Sollbeleg
    }

    public enum ZuschlagMode : short
    {
        Standard = 0,
        Vorgang = 1,
        VorgangMitOblig = 2,
        QuellBelegImmer = 3,
        QuellBelegProVogang = 4
    }
}
