using System;



namespace belnetor.Sage100.Wawi.Etikettierung
{
    /// <summary>
    /// Fields are numbered by declaration order, starting at 0. Inserting or reordering a member
    /// shifts the index of every later field.
    /// </summary>
    public enum BelegSerializerFieldIndex
    {
        Erfassungsart,
        Kennzeichen,
        BelId,
        Belegart,
        Belegjahr,
        Belegnummer,
        Belegdatum,
        Periode,
        A0Empfaenger,
        A0Matchcode,
        Referenznummer,
        Referenzzeichen,
        A0Adresse,
        A1Adresse
    }

    /// <summary>
    /// Fields are numbered by declaration order, starting at 0. Reordering members changes the
    /// position every later field maps to.
    /// </summary>
    public enum BelegPositionSerializerFieldIndex
    {
        BelPosId,
        BelPosStId,
        ReferenzBelPosStId,
        PosNummer,
        Artikelnummer,
        AuspraegungId,
        Bezeichnung1,
        Bezeichnung2,
        Matchcode,
        Einzelpreis,
        Wkz,
        DimensionsText,
        Langtext,
        VariantenText,
        AnzahlEtiketten,
        Lagerplatz,
        Menge,
        Mengeneinheit,
        Mengenart,
        ChargeSerienNrModus,
        ChargeSerienNr
    }

    /// <summary>
    /// Mandantenkonfiguration:
    /// Allgemein                  0025.0020.03
    /// Einkauf                    0025.0020.03
    /// Verkauf                    0025.0020.03
    /// Lager                      0025.0020.03
    /// EAN-Nummern-Suche          0025.0020.03
    /// Produktion                 0025.0020.03
    /// Rückverfolgbarkeit         0025.0020.03
    /// RFID-Einstellungen         0025.0020.03
    /// </summary>
    public static class MandantProperties
    {
        /// <summary>
        /// Each constant is a configuration key id in the 2502003xx range from the summary. Ids are
        /// not in group order, so look up a value here instead of inferring it from its neighbours.
        /// </summary>
        public struct Allgemein
        {
            public const int EANLandeskennzahl          = 250200301;
            public const int ILNBetriebsnummer          = 250200302;
            public const int KundeVKPreis               = 250200303;
            public const int ReportPrinterDefinition    = 250200304;
            public const int EtikettendruckSofort       = 250200305;
            public const int FreieChargeneingabe        = 250200314;
        }

        // the names the label menu (063) reads these general properties under
        public const int kundeVkPreisUebernehmen = Allgemein.KundeVKPreis;
        public const int freieChargeSeriennummerEingabe = Allgemein.FreieChargeneingabe;
        public const int direktdruckEtikett = Allgemein.EtikettendruckSofort;

        public struct Einkauf
        {
            public const int EtikettenOhneNachfrage     = 250200309;
            /// <summary>
            /// Holds 308 while EtikettenOhneNachfrage holds 309. Verkauf pairs them the other way
            /// round, so the two must not be swapped by analogy.
            /// </summary>
            public const int EtikettenanzahlAenderbar   = 250200308;
            public const int ChargeSerienNrBeruecksichtigen = 250200319;
        }

        public struct Verkauf
        {
            public const int PreiseAusVKBeleg           = 250200306;
            public const int EtikettenOhneNachfrage     = 250200310;
            public const int EtikettenanzahlAenderbar   = 250200307;
            public const int ChargeSerienNrBeruecksichtigen = 250200320;
            public const int HandelsstuecklistenAufloesen   = 250200325;
        }

        public struct Lager
        {
            public const int EtikettenOhneNachfrage     = 250200311;
            public const int EtikettenanzahlAenderbar   = 250200312;
            public const int ChargeSerienNrBeruecksichtigen = 250200321;
        }

        public struct EANNummernSuche
        {
            public const int ErwEANNummerSucheArtikelsuche = 250200326;
        }

        public struct Produktion
        {
            public const int EtikettenOhneNachfrage = 250200322;
            public const int EtikettenanzahlAenderbar = 250200323;
            public const int EtikettendruckModusPPS = 250200327;
            public const int EtikettendruckFertigmeldungPPS = 250200328;
        }

        public struct Rueckverfolgbarkeit
        {
            public const int EANNummerEntsprichtRVBEAN  = 250200313;
            public const int EtikettenPalAssi           = 250200324;
        }

        public struct RFIDEinkauf
        {
            public const int HerstellerRFIDReader   = 250200318;
            public const int AnschlussRFIDReader    = 250200316;
            public const int RS232Port              = 250200317;
        }
    }

    /// <summary>
    /// The Int16 backing limits values to -32768..32767. Values are set explicitly, so adding
    /// members between existing ones changes no stored number.
    /// </summary>
    public enum EtikettModes : Int16
    {
        None = 0,
        EkBeleg = 1,
        VkBeleg = 2,
        Menu = 3,
        Adresse = 4,
        AdresseBelege = 5,
        Lager = 6,
        FaBeleg = 7,
        FaBelegPos = 8,
        Arbeitsplatz = 9,
        Arbeitsgang = 10,
        Mitarbeiter = 11,
        Anlagen = 12,
        FaFertigmeldung = 13,
        FaMaterialPosition = 14,
        // names of the GARRITIX (061) and job (028) callers: a completion report is a feedback (Abmeldung)
        FaBelegAbmeldung = FaFertigmeldung,
        Lagerplatbuchung = 15,
        BelegerfassungRealtime = 16,
        LieferscheinRealtime = 17,
        WerkstattCafe = 18,
        Backgrund = 19,
        // names of the label screens (063): goods receipt / issue documents, the label menu (single labels, selection),
        // production orders and their positions, addresses and address documents, the workshop stock labels, the document
        // entry of a sales (direct) or other document
        Wareneingang = EkBeleg,
        WareneingangEtikettCommon = EkBeleg,
        Warenausgang = VkBeleg,
        Menue = Menu,
        SingleModus = Menu,
        Select = Menu,
        FertAuftrag = FaBeleg,
        FertigungsauftragEtikett = FaBeleg,
        FertAufPos = FaBelegPos,
        AdrStamm = Adresse,
        AdrBeleg = AdresseBelege,
        Werkstatt = WerkstattCafe,
        LieferscheineDirekt = LieferscheinRealtime,
        Lieferscheine = BelegerfassungRealtime,
        // names of the MDE labels (062): an unset print range, and the range of EK and VK documents (own value: its
        // USysabaUser configuration and the general factor)
        NotSet = None,
        Both = 20
    }

    public enum EtikettTypen
    {
        /// <summary>
        /// The type numbers start at 300, and Alle takes the first one. Zero is not a member, so
        /// default(EtikettTypen) names no type.
        /// </summary>
        Alle = 300,
        Adresse = 301,
        Artikel = 302,
        Lagerplatz = 303,
        Arbeitsplatz = 304,
        Arbeitsgang = 305,
        Mitarbeiter = 306,
        Anlagen = 307,
        // names of the label screens (063): the article labels of the menu, goods receipt and delivery note
        Standard = Artikel,
        WareneingangEtikett = Artikel,
        LieferscheinArtikelblatt = Artikel,
        // name of the MDE labels (062): lid label, read from the user's configuration (not the article's)
        DeckelEtikett = 308
    }

    /// <summary>
    /// Keine is 0, so an unset or default value means no batch or serial number handling.
    /// </summary>
    public enum ChargeSerienNrModes
    {
        Keine = 0,
        Charge = 1,
        Seriennummer = 2,
        // names of the label screens (063)
        None = Keine,
        Chargen = Charge,
        SerialNumbers = Seriennummer,
        Seriennr = Seriennummer,
        // name of the MDE labels (062)
        NotSet = Keine
    }

    /// <summary>
    /// No member has 0, so default(ReportPrinterDefinition) matches neither option.
    /// </summary>
    public enum ReportPrinterDefinition
    {
        Benutzerbezogen = 1,
        Artikelstamm = 2,
        // name of the label screens (063)
        Benutzer = Benutzerbezogen
    }

    public enum MdeCreateEtikettMode: Int16
    {
        /// <summary>
        /// Kein is 0, so the Int16 default selects no label creation.
        /// </summary>
        Kein = 0,
        Standard = 1,
        PosMengeFaktor = 2,
        PosMenge = 3,
        // names of the MDE labels (062): label count = captured quantity; quantity times factor, no default count
        EtikettMenge = PosMenge,
        VerpackungsEinheit = PosMengeFaktor
    }

    public enum RFIDReaderHersteller
    {
        CAEN = 0,
        metraTec = 1,
    }

    public enum RFIDReaderAnschluss
    {
        RS232 = 0,
        /// <summary>
        /// Value 1 is unused. Casting 1 yields a value that matches no member.
        /// </summary>
        USB = 2
    }

    /// <summary>
    /// Die Verwendung der EAN-Varianten / Grundartikel Kombinationen ist 
    /// auch anhand der Mandantenkonfiguration 0025 0023 bzw.
    /// 0025 0024 zu ermitteln. Aber der EAN Etikettierung ist es nicht bekannt,
    /// aus welchen Gründenn diese Daten angelegt wurden. Deswegen müssen in 
    /// der EAN-Etikettierung diese Werte explizit übergeben werden.
    /// Die Konfiguration ist einmalig vorzunehmen. Änderungen haben keine
    /// Auswirkung auf die EAN-Etikettierung, da die geänderten Daten
    /// nur in neu angelegte EAN verwendet werden.
    /// </summary>
    public enum EANCreateDeleteVariantenModus : Int16
    {
        Grundartikel = 1,
        Varianten = 2,
        /// <summary>
        /// 3 is the sum of Grundartikel (1) and Varianten (2).
        /// </summary>
        GrundartikelVarianten = 3,
        // names of the label screens (063): article, variant, both
        Artikel = Grundartikel,
        Auspraegung = Varianten,
        Beide = GrundartikelVarianten
    }

    /// <summary>
    /// No member has 0, so an unset value matches neither print mode.
    /// </summary>
    public enum EtikettendruckModusPPS
    {
        Fertigartikel = 1,
        FertigartikelUndRessourcen = 2,
        BelegerfassungProduktionsberestellung = 3,
        // the mode the production-order labels (063) test: only waste articles
        NurAbfallartikel = 4
    }
}
