using System;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit
{
    /// <summary>
    /// Shared setting keys and field names for the availability check. Changing a value breaks the
    /// link to data that is already stored.
    /// </summary>
    public static class Constants
    {
        #region GARRITIX Eigenschaften
        /// <summary>
        /// Enthält GARRITIX Eigenschaften
        /// </summary>
        public struct GarritixProperties
        {
            /// <summary>
            /// Enthält GARRITIX Eigenschaften auf Beleg
            /// </summary>
            public struct Beleg
            {
                /// <summary>
                /// These strings name custom properties on a document. The same name must be used
                /// wherever a property is written and read.
                /// </summary>
                public const string IgnoreWarningVerfuegbarkeit = "belnetorIgnoreWarningVerfuegbarkeit";
                public const string RefreshBelegerfassung = "abaRefreshBelegerfassung";
                public const string ChangePosToLastTermin = "abaChangePosToLastTermin";
                public const string IgnoreVerfuegbarkeit = "abaVerfuegbarkeitIgnoreVerfuegbarkeit";
                public const string Vorlauftage = "abaVerfuegbarkeitVorlauftage";
                public const string VerfuegbarkeitWarningAfterSave = "abaVerfuegbarkeitWarningAfterSave";
                public const string MenuValidateLieferterminFlag = "abaVerfuegbarkeitMenuValidateLieferterminFlag";
            }
            /// <summary>
            /// Enthält GARRITIX Eigenschaften auf BelegPos
            /// </summary>
            public struct BelegPosition
            {
                /// <summary>
                /// These keys name custom properties on a document line. Some use a different
                /// prefix than the rest, and a key is only matched by its exact text.
                /// </summary>
                public const string VerfuegbarkeitArtikelBestellArtikel = "BelnetorVerfuegbarkeitArtikelBestellArtikel";
                public const string VerfuegbarkeitArtikelFertigungArtikel = "BelnetorVerfuegbarkeitArtikelFertigungArtikel";
                public const string VerfuegbarkeitArtikelNachlieferung = "abaVerfuegbarkeitArtikelNachlieferung";
                public const string VerfuegbarkeitBelegPosMain = "abaVerfuegbarkeitBelegPosMain";
                public const string VerfuegbarkeitFixterminGeaendert = "abaVerfuegbarkeitFixterminGeaendert";
                public const string VerfuegbarkeitMenuFixterminGeaendertFlag = "BelnetorVerfuegbarkeitMenuFixterminGeaendertFlag";
                public const string VerfuegbarkeitDialogValidate = "BelnetorDialogVerfuegbarkeitValidate";
                public const string VerfuegbarkeitHinweistext = "abaVerfuegbarkeitBelPosHinweistext";
                public const string VerfuegbarkeitInfotextSpezial = "abaVerfuegbarkeitInfotextSpezial";
                public const string VerfuegbarkeitZubehoerArtikel = "abaVerfuegbarkeitZubehoerArtikel";

                /// <summary>
                /// Keys that hold references to the documents and batches covering a line's demand.
                /// </summary>
                public const string DeckerDispoStapel = "abaVerfuegbarkeitDeckerDispoStapel";
                public const string DeckerDispoStapelPos = "abaVerfuegbarkeitDeckerDispoStapelPos";
                public const string DeckerDispoStapelPosVerursacher = "abaVerfuegbarkeitDeckerDispoStapelPosVerursacher";
                public const string DeckerEkPos = "abaVerfuegbarkeitDeckerEKPos";
                public const string DeckerFaBeleg = "abaVerfuegbarkeitDeckerFaBeleg";
                public const string DeckerFaDispoStapel = "abaVerfuegbarkeitDeckerFaDispoStapel";
                public const string DeckerFaDispoStapelPos = "abaVerfuegbarkeitDeckerFaDispoStapelPos";
                public const string BedarfsdeckerMenge2Reduce = "belnetorVerfuegbarkeitBedarfsdeckerMenge2Reduce";
                public const string BedarfsdeckerLiefertermin = "belnetorVerfuegbarkeitBedarfsdeckerLiefertermin";

                /// <summary>
                /// State flags and values used while the availability check runs on a line.
                /// </summary>
                public const string MengeBasisLoaded = "abaVerfuegbarkeitMengeBasisLoaded";
                public const string MengeBestelltOffen = "abaVerfuegbarkeitMengeBestelltOffen";
                public const string LieferterminLoaded = "abaVerfuegbarkeitLieferterminLoaded";
                public const string VerfuegbarkeitInitialized = "abaVerfuegbarkeitInitialized";
                public const string BedarfsDeckerRef = "abaVerfuegbarkeitBedarfsDeckerRef";
                public const string BedarfsDeckerRefLoad = "abaVerfuegbarkeitBedarfsDeckerRefLoad";
                public const string VorgangDetails = "abaVerfuegbarkeitVorgangDetails";
                /// <summary>
                /// Key for the batches reserved as available for a line.
                /// </summary>
                public const string ReservedVerfuegbareChargen = "abaVerfuegbarkeitReservedVerfuegbareChargen";
                public const string SplittedPos = "abaVerfuegbarkeitSplittedPos";
                public const string BedarfsDecker = "abaVerfuegbarkeitBedarfsDecker";
                public const string BedarfsdeckerRequest = "abaVerfuegbarkeitBedarfsdeckerRequest";
                public const string TestText = "abaVerfuegbarkeitTestText";
                public const string VerfuegbarkeitBedarfsdeckerFAUnterbaugruppen = "BelnetorVerfuegbarkeitBedarfsdeckerFAUnterbaugruppen";
                public const string VerfuegbarkeitBedarfsdeckerFALosgroesse = "BelnetorVerfuegbarkeitBedarfsdeckerFALosgroesse";
                public const string VerfuegbarkeitBedarfsdeckerFAEinlasten = "BelnetorVerfuegbarkeitBedarfsdeckerFAEinlasten";
                public const string VerfuegbarkeitBedarfsdeckerFAKapazitaetsbelegung = "BelnetorVerfuegbarkeitBedarfsdeckerFAKapazitaetsbel";
            }
            /// <summary>
            /// Enthält GARRITIX Eigenschaften auf Fertigungsauftrag
            /// </summary>
            public struct FaBeleg
            {
                /// <summary>
                /// This has the same text as Beleg.IgnoreVerfuegbarkeit, so both refer to the same
                /// property name.
                /// </summary>
                public const string IgnoreVerfuegbarkeit = "abaVerfuegbarkeitIgnoreVerfuegbarkeit";
                public const string VerfuegbarkeitEinlasten = "abaVerfuegbarkeitEinlasten";
                public const string VerfuegbarkeitManager = "abaVerfuegbarkeitManager";
            }
            /// <summary>
            /// Enthält GARRITIX Eigenschaften auf Fertigungsauftragsposition
            /// </summary>
            public struct FaBelegPosition
            {
                /// <summary>
                /// Keys for production order lines. VerfuegbarkeitInitialized and BedarfsDeckerRef
                /// have the same text as their counterparts on document lines.
                /// </summary>
                public const string BedarfsterminLoaded = "abaVerfuegbarkeitBedarfsterminLoaded";
                public const string FertigungmengeOffen = "abaVerfuegbarkeitFertigungmengeOffen";
                public const string FertigungmengeLoaded = "abaVerfuegbarkeitFertigungmengeLoaded";
                public const string VerfuegbarkeitInitialized = "abaVerfuegbarkeitInitialized";
                public const string BedarfsDeckerRef = "abaVerfuegbarkeitBedarfsDeckerRef";
                public const string BelegPositionDetails = "abaVerfuegbarkeitBelegPositionDetails";
            }
        }
        #endregion

        #region Man. Prop.
        /// <summary>
        /// Enthält Manprops der Verfügbarkeitsanzeige
        /// </summary>
        public struct ManPropVerfuegbarkeit
        {
            /// <summary>
            /// Anzahl Arbeistage pro Woche
            /// </summary>
            public const int ArbeitstageProWoche = 250204101;

            /// <summary>
            /// Anzahl Tage Standard Qualitätssicherungszeit (QSZ) 
            /// </summary>
            public const int AnzahlTageQsz = 250204102;

            /// <summary>
            /// Automatische Ermittlung Ausliefer-/Liefertermin
            /// </summary>
            public const int AutomatischeErmittlungLiefertermin = 250204103;

            /// <summary>
            /// Position löschen, wenn nicht liefer-/lieferbar
            /// </summary>
            public const int PositionLoeschenWennNichtLieferbar = 250204104;

            /// <summary>
            /// Abfrage verschiebung Liefertermin bzw. Grund der Verschiebung
            /// </summary>
            public const int AbfrageVerschiebungsgrund = 250204105;

            /// <summary>
            /// Aktualisierung der Liefertermine in den Belegpositionen
            /// </summary>
            public const int AktualisierungLieferterminInBeleg = 250204106;

            /// <summary>
            /// Automatische Aktualisierung der verfügbaren Menge im Artikelstamm
            /// </summary>
            public const int AutoAktualisierungMengeVerfuegbarArtikelstamm = 250204108;

            /// <summary>
            /// Automatische Aktualisierung der verfügbaren Menge im Artikelstamm ohne Berücksichtigung der Bestellung in Tagen
            /// </summary>
            public const int AutoAktualisierungMengeVerfuegbarArtikelstammIgnoreBestellungInTage = 250204109;

            /// <summary>
            /// Split Vorgang bei abweichendem Liefertermin (ja/nein).
            /// </summary>
            public const int SplitProLieferterminBelegInVorgang = 250204110;

            /// <summary>
            /// Zielbelegart der Positionen
            /// </summary>
            public const int PositionOrderBelegartZiel = 250204111;

            /// <summary>
            /// Nullmengenbeleg im Vorgang
            /// </summary>
            public const int PositionNullmengenBelegInVorgang = 250204112;

            /// <summary>
            /// Positionsbeleg im Vorgang
            /// </summary>
            public const int PositionOrderBelegInVorgang = 250204113;

            /// <summary>
            /// Hier wird geregelt, ob die Verfügbarkeit für Produktionsteile ebenfalls berücksichtigt werden soll.
            /// </summary>
            public const int VerfuegbarkeitPruefenProduktion = 250204114;

            /// <summary>
            /// Nullmengenbeleg pro Liefertermin
            /// </summary>
            public const int PositionNullmengenBelegProLiefertermin = 250204116;

            /// <summary>
            /// Vorhandenen Nullmengenbeleg nutzen
            /// </summary>
            public const int PositionNullmengenBelegVorhandenNutzen = 250204117;

            /// <summary>
            /// Beleg pro Liefertermin
            /// </summary>
            public const int BelegProLiefertermin = 250204118;

            /// <summary>
            /// Hier wird geregelt, ob die Verfügbarkeit für verkaufsfähige Artikel verpflichtend ist. 
            /// </summary>
            public const int VerfuegbarkeitPruefenVerkauf = 250204119;

            /// <summary>
            /// Bestimmt den Mindestlevel zum Start der Verfügbarkeitsprüfung in Einkauf/Verkauf/Produktion
            /// </summary>
            public const int PruefEbeneVerfuegbarkeit = 250204120;

            /// <summary>
            /// Wochentag des Annahmeschlusses
            /// </summary>
            public const int AnnahmeschlussWochentag = 250204121;

            /// <summary>
            /// Split-Position bei Nachlieferung
            /// </summary>
            public const int SplitPosBeiNachlieferung = 250204122;

            /// <summary>
            /// Chargenreinheit definiert durch gleiche Chargennummer aus Ressource
            /// </summary>
            public const int ChargenreinheitDefiniertDurchGleicheChargenNrAusRessource = 250204123;

            /// <summary>
            /// Berücksichtigung des Freigabestatus von Chargen im Verkauf
            /// </summary>
            public const int BeruecksichtigungChargenStatusVerkauf = 250209301;

            /// <summary>
            /// Überprüft ob für Artikelauspägungen Analysemerkmale am Kontokorrent hinterlegt sind und überprüft diese bei der Bestimmung des verfügbaren Bestandes mit Chargen
            /// </summary>
            public const int CheckKontoAnalysemerkmaleBeiErmittlungBestandVerkauf = 250204124;

            /// <summary>
            /// Anzahl Tage PVZ
            /// </summary>
            public const int AnzahlTagePvz = 250204125;

            /// <summary>
            /// Berücksichtigung der Wiederbeschaffungszeit in der Verfügbarkeitsprüfung
            /// </summary>
            public const int BeruecksichtigungWbz = 250204126;

            /// <summary>
            /// Berücksichtigung der Produktionsvorlaufzeit in der Verfügbarkeitsprüfung
            /// </summary>
            public const int BeruecksichtigungPvz = 250204127;

            /// <summary>
            /// Berücksichtigung der Qualitätssicherungszeit in der Verfügbarkeitsprüfung
            /// </summary>
            public const int BeruecksichtigungQsz = 250204128;

            /// <summary>
            /// Produktionsdatum, ab dem die Verfügbarkeitsprüfung in der Produktion stattfinden soll
            /// </summary>
            public const int VerfuegbarkeitPruefenProduktionAbDatum = 250204130;

            /// <summary>
            /// Standardliefertermin bei Nichtverfügbarkeit
            /// </summary>
            public const int StandardLieferterminBeiNichtVerfuegbarkeit = 250204131;

            /// <summary>
            /// Status bei Verschiebung von Lieferterminen
            /// </summary>
            public const int StatusVerschiebungVonLieferterminen = 250204132;

            /// <summary>
            /// Bestand von Assemblyartikeln
            /// </summary>
            public const int AssemblyArtikelBestand = 250204199;
        }
        #endregion

        #region "Verfügbarkeitsmanager"
        /// <summary>
        /// Enthält Belegarten
        /// </summary>
        public struct Belegarten
        {
            /// <summary>
            ///  Belegart Bestellung
            /// </summary>
            public const string Bestellung = "EBB";
        }
        /// <summary>
        /// Konstant für den VerfuegbarkeitManager
        /// </summary>
        public const string VerfuegbarkeitManagerChargen = "VerfuegarbeitkeitManagerChargen";

        /// <summary>
        /// Konstant für den VerfuegbarkeitManager
        /// </summary>
        public const string VerfuegbarkeitManagerDefault = "VerfuegarbeitkeitManagerDefault";

        /// <summary>
        ///  Konstant für den VerfuegbarkeitManager
        /// </summary>
        public const string VerfuegbarkeitManagerDefaultManualCall = "VerfuegarbeitkeitManagerDefaultManualCall";

        /// <summary>
        /// Formatvorlage für die Kennung von Bedarfsdecker-Stapeln
        /// </summary>
        public const string BedarfsdeckerStappelKennung = "VFB{0}_{1}";
        #endregion

        #region Userfelder
        /// <summary>
        /// Enthält Userfelder
        /// </summary>
        public struct UserFields
        {
            /// <summary>
            /// Breite eines Artikels.
            /// </summary>
            public const string ArtikelBreite = "USER_Breite";

            /// <summary>
            /// Länge eines Artikels.
            /// </summary>
            public const string ArtikelLaenge = "USER_Laenge";

            /// <summary>
            /// Wochentag des Artikelsannahmeschlusses
            /// </summary>
            public const string ArtikelAnnahmeschlussWochentag = "USER_AnnahmeschlussWochentag";

            /// <summary>
            /// Artikelauspägungsweites Lieferkennzeichen 
            /// </summary>
            public const string ArtikelLieferkennzeichen = "USER_Lieferkennzeichen";

            /// <summary>
            /// Artikel mit Nachlieferung
            /// </summary>
            public const string ArtikelMitNachlieferung = "USER_Nachlieferung";

            /// <summary>
            /// Zeit in Tagen zwischen Wareneingang Lieferung und Freigabe/Lagerung der Ware (Qualitätssicherung)
            /// </summary>
            public const string ArtikelQualitaetssicherungszeit = "USER_Qualitaetssicherungszeit";

            #region PROD_V800_FA_GANTT

            /// <summary>
            /// Produktionsvorlaufzeit eines Artikels in Tagen
            /// </summary>
            public const string ArtikelVarianteProdVorlaufzeit = "USER_Produktionsvorlaufzeit";
            #endregion

            #region  Verkaufsbelegart
            /// <summary>
            /// Mindestzeitraum zwischen Erstellungsdatum und Liefertermin damit der Liefertermin eingehalten werden kann.
            /// </summary>
            public const string BelegartVkLieferterminVorlauftage = "USER_LieferterminVorlauftage";

            /// <summary>
            /// Fixtermin in der Verfügbarkeitsanzeige anzeigen.
            /// </summary>
            public const string BelegartVkAnzeigeFixtermin = "USER_VerfuegbarkeitAnzeigeFixtermin";

            /// <summary>
            /// Hinweistext der Verfügbarkeitsanzeige.
            /// </summary>
            public const string BelegartVkAnzeigeHinweistext = "USER_VerfuegbarkeitHinweistext";

            /// <summary>
            /// Auslieferung ab Liefertermin prüfen.
            /// </summary>
            public const string BelegartVkPruefeAuslieferungAb = "USER_PruefeAuslieferungAb";

            /// <summary>
            /// Verfügbarkeitsprüfung beim Transformieren von Belegen.
            /// </summary>
            public const string BelegartVkPruefeVerfuegbarkeitBelegTransform = "USER_PruefeVerfuegbarkeitBelegTransform";

            /// <summary>
            /// Verfügbarkeitsprüfung vor dem Speichern des Belegs.
            /// </summary>
            public const string BelegartVkPruefeVerfuegbarkeitBelegBeforeSave = "USER_PruefeVerfuegbarkeitBelegBeforeSave";

            /// <summary>
            /// Verfügbarkeitsprüfung bei der Positionseingabe.
            /// </summary>
            public const string BelegartVkPruefeVerfuegbarkeitPosEingabe = "USER_PruefeVerfuegbarkeitPosEingabe";

            #endregion

            #region Kontokorrent

            /// <summary>
            /// Lieferung chargenrein.
            /// </summary>
            public const string KontokorrentLieferungChargenrein = "USER_LieferungChargenrein";

            /// <summary>
            /// Sprache der Ressourcenliste.
            /// </summary>
            public const string KontokorrentRessListeSprache = "USER_SpracheRessListe";

            /// <summary>
            /// Teilmengenlieferung erlaubt.
            /// </summary>
            public const string KontokorrentTeilmengenlieferung = "USER_Teilmengenlieferung";

            /// <summary>
            /// Fixtermin in der Verfügbarkeitsanzeige anzeigen.
            /// </summary>
            public const string KontokorrentVkAnzeigeFixtermin = "USER_MitVerfuegbarkeitAnzeigeFixtermin";

            /// <summary>
            /// Anzahl Anlieferungstage.
            /// </summary>
            public const string KontokorrentAnlieferungTage = "USER_AnlieferungTage";

            /// <summary>
            /// Kundenbezogene Fertigungsaufträge.
            /// </summary>
            public const string KontokorrentFaKundenbezogen = "USER_FaKundenbezogen";
            #endregion

            /// <summary>
            /// Lagerstandort
            /// </summary>
            public const string Standort = "USER_Standort";

            /// <summary>
            /// Anzahl Anlieferungstage am Beleg.
            /// </summary>

            public const string VkBelegAnlieferungTage = "USER_AnlieferungTage";

            /// <summary>
            /// Fixtermin am Beleg aktiviert.
            /// </summary>
            public const string VkBelegFixtermin = "USER_Fixtermin";

            /// <summary>
            /// Aktiviert die Kommissionierung
            /// </summary>
            public const string VkBelegKommissionierFreigabe = "USER_KommissionierFreigabe";

            /// <summary>
            /// Fertigungsmenge der Belegposition
            /// </summary>
            public const string VkBelegPosFertigungmenge = "USER_Fertigungmenge";
            /// <summary>
            /// Fertigungsvariante der Belegposition
            /// </summary>
            public const string VkBelegPosFertigungVariante = "USER_Fertigungvariante";

            /// <summary>
            /// Kennzeichnet einen Verfügbarkeitsfehler der Belegposition
            /// </summary>
            public const string VkBelegPosVerfuegbarkeitFehler = "USER_VerfuegbarkeitIstFehler";

            /// <summary>
            /// Ursprünglicher Liefertermin der Belegposition
            /// </summary>
            public const string VkBelegPosLieferterminUrsprung = "USER_LieferterminUrsprung";

            /// <summary>
            /// Verfügbarkeitswarnung nach dem Speichern
            /// </summary>
            public const string VkBelegWarningAfterSave = "USER_VerfuegbarkeitWarnung";
            /// <summary>
            /// Menge VP der Belegposition
            /// </summary>
            public const string VkBelegPosMengeVp = "USER_MengeVP";

            /// <summary>
            /// Enthält die Ursprungsmenge der Artikelvkpos
            /// </summary>
            public const string VkBelegPosMengeArtVkPos = "USER_MengeArtVkPos";

            /// <summary>
            /// OC-Datum
            /// </summary>
            public const string UserFieldOcDate = "USER_OCDate";

            /// <summary>
            /// Wird die Prüfung für den Artikel ausgeführt..
            /// </summary>
            public const string RessPositionMitPruefungVerfuegbarkeit = "USER_PruefungVerfuegbarkeit";

            /// <summary>
            /// Gibt an ob die Verfügbarkeitsprüfung ausgelöst wurde um den Bedarfsdecker anzuzeigen
            /// </summary>
            public const string FaBelegIstVerfuegbarkeitBedarfsdecker = "USER_IstVerfuegbarkeitBedarfsdecker";
        }
        #endregion

        #region Gruppentypen

        /// <summary>
        /// Gruppentyptyp Bundesland
        /// </summary>
        public const int GruppenTypBundesland = 1250204102;

        #endregion

        #region Security
        /// <summary>
        /// Enthält sicherheitsrelevante Informationen
        /// </summary>
        public struct Security
        {

            /// <summary>
            /// Name der App
            /// </summary>
            public const string AppName = "Verfügbarkeitsanzeige";

            /// <summary>
            /// Zu benutzende AppID
            /// </summary>
            public const short AppId = 41;

            /// <summary>
            /// Zu benutzende Revision
            /// </summary>
            public const short AppRevision = 2;

            /// <summary>
            /// Immer false, da die Verfügbarkeitsanzeige nicht im Client Server Modus lizensierbar sein soll.
            /// </summary>
            public const bool IsClientLic = false;

            /// <summary>
            /// Immer false, da die Verfügbarkeitsanzeige nicht in der Lite-Version sein soll.
            /// </summary>
            public const bool IsLightVersion = false;
        }

        #endregion
    }
}
