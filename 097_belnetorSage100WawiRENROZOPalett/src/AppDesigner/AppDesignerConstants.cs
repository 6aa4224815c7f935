/*
 * Groups the string names the designers use at run time for extra fields, data containers,
 * designer attributes, function-call parameters and data service calls, nested so each name is
 * reached by a path such as AppDesignerConstants.DatenstrukturFelder.BelegPosition.Dirty. Every
 * member is a const string, so the compiler copies the literal into each caller, and a changed
 * value takes effect only where the calling code is rebuilt. The structs hold no instance data and
 * only group the names. Several literals, such as "Dirty", "Canceled", "Kennzeichen" and
 * "Bestand", recur in more than one struct, so a search for one literal can hit members of
 * different groups.
 */
namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.AppDesigner
{
    public static class AppDesignerConstants
    {
        //! Konstanten welche zur Laufzeit in den Designern benötigt werden aber nicht im Entwicklerstudio oder von der DLL zur Verfügung stehen.
        public struct DatenstrukturFelder
        {
            /// <summary>
            /// Extra field names on a document line; the values mix the "Belnetor" and "belnetor"
            /// prefixes, so keep each one exactly as written.
            /// </summary>
            public struct BelegPosition
            {
                /// <summary>
                /// Canceled, CanceledMessage and Dirty carry no prefix and use the same literals as
                /// members of LadungstraegerErfassungDataContainer and BelegPositionPalettenUI, so
                /// one key string can name a line field here and a container or row field there.
                /// </summary>
                public const string
                    PalettePosReferencenManuell = "BelnetorPalettePosReferencenManuell",
                    PalettePosReferencenLeer = "BelnetorPalettePosReferencenLeer",
                    PalettePosReferencen = "belnetorPalettePositionReferencen",
                    PalettePosReferencenDeleted = "belnetorPalettePositionReferencenDeleted",
                    PaletteInfoText = "BelnetorPalettenInfoText",
                    BelegPositionPalettenUI = "BelnetorPositionPalettenUI",
                    PaletteMitFreigabe = "BelnetorPositionPalettenMitFreigabe",
                    Canceled = "Canceled",
                    CanceledMessage = "CanceledMessage",
                    Dirty = "Dirty";

            }
            /// <summary>
            /// Each value is spelled exactly like its member name, so nameof(Versandeinheit) yields
            /// the same string as the constant; renaming a member without changing its literal
            /// breaks that match. Key, GUID, Dirty, Deleted and IstManuell sit in the same flat set
            /// as the business fields such as Menge and Charge.
            /// </summary>
            public struct BelegPositionPalettenUI
            {
                public const string
                    Versandeinheit = "Versandeinheit",
                    VersandeinheitFormatiert = "VersandeinheitFormatiert",
                    Belegjahr = "Belegjahr",
                    StID = "StID",
                    Lagerkennung = "Lagerkennung",
                    PlatzID = "PlatzID",
                    Kurzbezeichnung = "Kurzbezeichnung",
                    Bestand = "Bestand",
                    Menge = "Menge",
                    Mengeneinheit = "Mengeneinheit",
                    MengeNks = "MengeNks",
                    GUID = "GUID",
                    Key = "Key",
                    Dirty = "Dirty",
                    Artikelnummer = "Artikelnummer",
                    AuspraegungId = "AuspraegungId",
                    Charge = "Charge",
                    Seriennummern = "Seriennummern",
                    FreigabeStatus = "FreigabeStatus",
                    Deleted = "Deleted",
                    IstManuell = "IstManuell";
            }
            /// <summary>
            /// Every value equals its member name except LadungstraegerVerleihbestand, whose
            /// literal is "LadungstraegerVerleihbestaende", so code that builds the key from the
            /// member name instead of using the constant gets a different string. The
            /// Ladungstraeger and Lagentrenner entries come in matching Automatisch, Abgang and
            /// Zugang triples.
            /// </summary>
            public struct LadungstraegerErfassungDataContainer
            {
                public const string
                    LadungstraegerErfassungJson = "LadungstraegerErfassungJson",
                    LadungstraegerErfassungLoadJson = "LadungstraegerErfassungLoadJson",
                    BelID = "BelID",
                    Erfassungsart = "Erfassungsart",
                    Kennzeichen = "Kennzeichen",
                    Wirkung = "Wirkung",
                    Kto = "Kto",
                    Kunde = "Kunde",
                    KundeMatchcode = "KundeMatchcode",
                    Lieferant = "Lieferant",
                    LieferantMatchcode = "LieferantMatchcode",
                    Canceled = "Canceled",
                    CanceledMessage = "CanceledMessage",
                    LadungstraegerVerleihbestand = "LadungstraegerVerleihbestaende",
                    LadungstraegerAutomatisch = "LadungstraegerAutomatisch",
                    LadungstraegerAbgang = "LadungstraegerAbgang",
                    LadungstraegerZugang = "LadungstraegerZugang",
                    LagentrennerAutomatisch = "LagentrennerAutomatisch",
                    LagentrennerAbgang = "LagentrennerAbgang",
                    LagentrennerZugang = "LagentrennerZugang"
                    ;
            }
            /// <summary>
            /// Field names for one entry, each literal equal to its member name. Kennzeichen and
            /// Bezeichnung appear with the same text in
            /// LadungstraegerErfassungVerleihbestandDataContainer, and Kennzeichen also in
            /// LadungstraegerErfassungDataContainer.
            /// </summary>
            public struct LadungstraegerErfassungPositionDataContainer
            {
                public const string
                    Kennzeichen = "Kennzeichen",
                    Bezeichnung = "Bezeichnung",
                    Anzahl = "Anzahl",
                    Faktor = "Faktor",
                    Berechnung = "Berechnung",
                    Bewegungsart = "Bewegungsart",
                    Verursacher = "Verursacher",
                    VerursacherIntern = "VerursacherIntern";
            }

            /// <summary>
            /// Field names for one Verleihbestand entry, again equal to the member names; Bestand
            /// has the same literal as BelegPositionPalettenUI.Bestand.
            /// </summary>
            public struct LadungstraegerErfassungVerleihbestandDataContainer
            {
                public const string
                    Artikel = "Artikel",
                    Matchcode = "Matchcode",
                    Bestand = "Bestand",
                    Basismengeneinheit = "Basismengeneinheit",
                    Kennzeichen = "Kennzeichen",
                    Bezeichnung = "Bezeichnung",
                    LetzteBewegung = "LetzteBewegung";
            }

            /// <summary>
            /// Here each literal is the member name with a lowercase "belnetor" prefix, for example
            /// IstVeArtikel becomes "belnetorIstVeArtikel", unlike the capitalised prefix on most
            /// BelegPosition names.
            /// </summary>
            public struct Lagerbuchung
            {
                public const string
                    VersandeinheitenPosFlatItems = "belnetorVersandeinheitenPosFlatItems",
                    VersandeinheitenSerialisiert = "belnetorVersandeinheitenSerialisiert",
                    IstVeArtikel = "belnetorIstVeArtikel";
            }

            /// <summary>
            /// Follows the same lowercase-prefix rule: ChargeExtern is stored as
            /// "belnetorChargeExtern".
            /// </summary>
            public struct LagerbuchungCharge
            {
                public const string
                    ChargeExtern = "belnetorChargeExtern";
            }

            //! Componentenmain für den Designer der RVB Verwaltung.
            public struct VersandeinheitenStamm
            {
                //! Prefixbezeichner der Componentenmain Container innerhalb des Designers.
                public const string
                    ContainerPalettePraefix = "PAL_",
                    ContainerPalettePositionPraefix = "PAL_POS_",
                    ContainerPalettePositionChargePraefix = "PAL_POS_CH_",
                    ContainerPalettePositionSerienNrPraefix = "PAL_POS_SN_",
                    ContainerPaletteVKPraefix = "PAL_REF_VK_",
                    ContainerPaletteEKPraefix = "PAL_REF_EK_",
                    ContainerPaletteLagerPraefix = "PAL_REF_LAGER_",
                    ContainerPalettePpsPraefix = "PAL_REF_PPS_",
                    ContainerPaletteKommPraefix = "PAL_KOMM_",
                    ContainerPaletteTrackingPraefix = "PAL_TRACKING_",
                    ContainerPaletteChildPalettenPraefix = "PAL_CHILD_",
                    ContainerPaletteSonderfreigabenPraefix = "PAL_SONDERFREIGABEN_",
                    ContainerPaletteSperrgruendePraefix = "PAL_SPERRGRUENDE_";

                /// <summary>
                /// Most attribute names are a container prefix plus a field word:
                /// PalettePosChargeMenge is "PAL_POS_CH_" + "Menge" and PaletteTrackingMengeNKS is
                /// "PAL_TRACKING_" + "MengeNKS", while the KeyWordsSub names carry no prefix at
                /// all. The prefixes nest, so "PAL_POS_CH_Menge" also starts with "PAL_POS_" and
                /// "PAL_"; a StartsWith test has to try the longest prefix first to place a name in
                /// the right container.
                /// </summary>
                public const string
                KeyWordsSubPalettenPos = "PalettenPos",
                KeyWordsSubPalettenPosChargen = "PalettenPosChargen",
                KeyWordsSubPalettenPosSeriennummern = "PalettenPosSeriennummern",
                KeyWordsSubPalettenReferenzenEK = "PalettenReferenzenEK",
                KeyWordsSubPalettenReferenzenVK = "PalettenReferenzenVK",
                KeyWordsSubPalettenReferenzenLager = "PalettenReferenzenLager",
                KeyWordsSubPalettenReferenzenPps = "PalettenReferenzenPps",
                KeyWordsSubPalettenChildPaletten = "PalettenChildPaletten",
                KeyWordsSubPalettenKommissionierungIn = "PalettenKommissionierungIn",
                KeyWordsSubPalettenKommissionierungOut = "PalettenKommissionierungOut",
                KeyWordsSubPalettenTracking = "PalettenTracking",
                KeyWordsSubPalettenSonderfreigaben = "PalettenSonderfreigaben",
                KeyWordsSubPalettenSperrgruende = "PalettenSperrgruende",
                KeyWordsPaletteVersandeinheit = "PAL_Versandeinheit",
                KeyWordsPaletteBelegjahr = "PAL_Belegjahr",
                KeyWordsPaletteGUID = "PAL_GUID",

                PaletteLagerplatzKurzbezeichnung = "PAL_LagerplatzKurzbezeichnung",
                PaletteLagerplatzBezeichnung = "PAL_Lagerplatzbezeichnung",
                PaletteLadungstraeger = "PAL_Ladungstraeger",
                PaletteLagentrenner = "PAL_Lagentrenner",
                PaletteIstInBestand = "PAL_IstInBestand",

                //! Bezeichner der einzelnen Attribute innerhalb des Designers -- Allgemein zu allen Positionstypen.
                PalettePosVarianteText = "PAL_POS_VarianteText",

                //! Bezeichner der Felder im Designer -- Positionstypen Standard.
                PalettePosMenge = "PAL_POS_Menge",                              // Menge
                PalettePosMengeBasis = "PAL_POS_MengeBasis",                    // Menge in der Basiseinheit
                PalettePosMengeNKS = "PAL_POS_MengeNKS",
                PalettePosChargenText = "PAL_POS_ChargenText",
                PalettePosSerienNrText = "PAL_POS_SeriennummernText",

                //! Bezeichner der Felder im Designer - Chargen.
                PalettePosChargenpflicht = "PAL_POS_Chargenpflicht",                // Ist die Position Chargenpflichtig?
                PalettePosNachweispflicht = "PAL_POS_Nachweispflicht",              // Ist die Position Nachweispflichtig?
                PalettePosLagerplatz = "PAL_POS_LagerplatzID",                      // Lagerort der Position

                //! Bezeichner der Felder im Designer - Trackings
                PaletteTrackingMengeNKS = "PAL_TRACKING_MengeNKS",

                //! Bezeichner der Felder im Designer -- Positionsliste
                KeyWordsPalettePosCollectionKey = "PAL_POS_CollectionKey",
                KeyWordsPalettePosStId = "PAL_POS_StID",
                KeyWordsPalettePosArtikelnummer = "PAL_POS_Artikelnummer",
                KeyWordsPalettePosAuspraegungId = "PAL_POS_AuspraegungId",

                //! Bezeichner der einzelnen Felder im Designer -- Chargenliste
                KeyWordsPalettePosChargenCollectionKey = "PAL_POS_CH_CollectionKey",
                KeyWordsPalettePosChargenCharge = "PAL_POS_CH_Charge",
                PalettePosChargeMenge = "PAL_POS_CH_Menge",
                PalettePosChargeVerfallsdatum = "PAL_POS_CH_Verfallsdatum",

                //! Bezeichner der einzelnen Permissions welche in der DLL vorgegeben werden, aber von den Sage Designern geprüft werden.
                PermissionNameDataEditPalettenstammdaten = "Application_ediVersandeinheitenStamm.100000023.RVB_VE_Verwaltung",

                //! Bezeichner der einzelnen Optionennamen welche in der DLL vorgegeben werden, aber von Sage designern bereitgestellt werden müssen.
                OptionNamePart = "Part";
            }
        }

        //! Konstanten welche zur Laufzeit in den Designern benötigt werden aber nicht im Entwicklerstudio oder von der DLL zur Verfügung stehen.
        public struct FunctionCallParameter
        {
            /// <summary>
            /// Three numbered slots whose values are "FunctionCallParameter" followed by the digit
            /// 1, 2 or 3; no slot exists outside that range.
            /// </summary>
            public const string
                Parameter1                      = "FunctionCallParameter1",
                Parameter2                      = "FunctionCallParameter2",
                Parameter3                      = "FunctionCallParameter3";
        }

        //! Konstanten welche zur Laufzeit in den Designern benötigt werden aber nicht im Entwicklerstudio oder von der DLL zur Verfügung stehen.
        public struct LadungstraegerErfassungDataServiceCalls
        {
            /// <summary>
            /// Call names for the Ladungstraeger entry dialog; each literal equals its member name
            /// and all begin with "LadungstraegerErfassung", the same text that starts the
            /// LadungstraegerErfassungJson and LadungstraegerErfassungLoadJson field names, so only
            /// the full string tells a call name from a field name.
            /// </summary>
            public const string                 LadungstraegerErfassungSerialize             = "LadungstraegerErfassungSerialize",
                                                LadungstraegerErfassungOpenDialog            = "LadungstraegerErfassungOpenDialog",
                                                LadungstraegerErfassungCloseDialog           = "LadungstraegerErfassungCloseDialog",
                                                LadungstraegerErfassungAfterInputLadungstraeger = "LadungstraegerErfassungAfterInputLadungstraeger",
                                                LadungstraegerErfassungAfterInputLagentrenner   = "LadungstraegerErfassungAfterInputLagentrenner";
        }
    }
}
