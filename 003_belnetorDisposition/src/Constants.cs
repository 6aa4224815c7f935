namespace belnetor.Disposition
{
    /// <summary>
    /// Shared names and property numbers. MandantProperties mirrors ManProperties and must keep the
    /// same numbers for the same setting.
    /// </summary>
    public class Constants
    {
        public struct DisModelNames
        {
            public const string DisModelExecuteTotal = "DisModel.Execute";
            public const string DisModelExecuteArtikel = "DisModel.Artikel";
            public const string DisModelExecuteLicense = "DisModel.Lizenzvalidierung";
        }

        public struct Common
        {
            /// <summary>
            /// Both Common short codes go into collection keys, so changing them breaks matching
            /// against keys that were built earlier.
            /// </summary>
            public const string DispoItemRef = "belnetorDispoItem"; // Ref für Mengenrelevante Vorgänge, die gegenseitig immer gelöscht werden sollen.
            /// <summary>
            /// Stock under this key is included in the calculation but is not assigned to any
            /// single item.
            /// </summary>
            public const string IgnoredStandort = "ignored"; // Kürzel im Collection Key, um Bestände mit in die Berechnung einzubeziehen, aber nicht einzelnen Dispoitems zurechenbar sind.
            public const string OhneStandort = "ohne"; // Kürzel im Collection Key, um Bestände mit in die Berechnung einzubeziehen, aber nicht einzelnen Dispoitems zurechenbar sind.

        }

        public struct MandantProperties
        {
            public const int PlanermittlungAufBasis = 250200501; // "Planermittlung auf Basis"
            public const int HistorischeAbgaenge = 250200502; // "Historische Abgänge"
            public const int Planungszyklus = 250200503; // "Planungszyklus"
            public const int WarnzeitraumBlau = 250200504; // "Warnzeitraum 'blaue Liste'"
            public const int SicherheitsbestandBeruecksichtigen = 250200505; // "Sicherheitsbestand berücksichtigen"
            public const int MindestbestandBeruecksichtigen = 250200506; // "Mindestbestand berücksichtigen"
            public const int Beschaffungszyklus = 250200507; // "Beschaffungszyklus"
            public const int InaktiveArtikel = 250200508; // "Nicht disponierende Artikel"
            public const int Statistikzeitraum = 250200509; // "Statistikzeitraum (Mo-So)"
            public const int StandardabweichungZeitraum = 250200510; // "Herkunft für Berechnung Standardabw."
            public const int StandardabweichungDatenherkunft = 250200511; // "Standardabweichung aus"
            public const int AbcAnalyseArtikelA = 250200512; // "ABC-Analyse: Artikel A"
            public const int AbcAnalyseArtikelB = 250200513; // "ABC-Analyse: Artikel B"
            public const int AbcAnalyseVkMitRessourcen = 250200514; // "Ressourcenbedarf mit einbeziehen"
            public const int PlanAusVkGewichtung = 250200515; // "Gewichtung aktuelles Jahr"
            public const int StandortBeruecksichtigen = 250200516; // "Standort berücksichtigen"
            public const int PlanAusVkTrend = 250200518; // "Trend aktuelles Jahr"
            public const int PlanAusVkWachstumsFaktor = 250200519; // "Wachstumsfaktor"
            public const int PlanAusVkSaisonfaktorGlaetten = 250200520; // "Ausgleich von Saisonfaktoren glätten"
            public const int GrundartikelAnzeigen = 250200521; // "Grundartikel im Bestandsnachweis anzeigen"

            public const int MhdAusschliessen = 250200528; // "Zugänge mit MHD-Status ignorieren"

            public const int WBZRahmen = 250200529; // "Ggfs. Wiederbeschaffungszeit begrenzen (Tage von/bis)"
            public const int PPPSWiederbeschaffungszeit = 250200530; // "Plan-WBZ aus PPS-Belegen erstellen"

            public const int SaisonfaktorBezug = 250200531; // "Saisonfaktoren beziehen sich auf"
            public const int SaisonfaktorZeitraum = 250200532; // "Saisonfaktoren aus (Monate)"
            public const int SaisonfaktorHerkunft = 250200533; // "Herkunft für Berechnung Saisonfaktoren" 

            public const int PlanAusVkHerkunft = 250200536; // "Herkunft für Bedarfsermittlung"
            /// <summary>
            /// Fills the number 250200535, which ManProperties leaves unused.
            /// </summary>
            public const int AbcHerkunft = 250200535;

            /// <summary>
            /// Outside the 2502005xx range, so it is not read by the range query of GetConfig.
            /// </summary>
            public const int TerminierungsArt = 250207814;

            public const int VKBelegKennzeichen = 250200537; // "Verkaufsbelegkennzeichen"
            public const int PrioritaetVerwenden = 250200538; // "Priorität vom Zugang aus PPS-Beleg verwenden"
            public const int Restlaufzeit = 250200539; // "Restlaufzeit von Fertigmeldungsmaterial"
            public const int MaterialOhneFertigmeldung = 250200541;
            public const int HerkunftWiederbeschaffungszeit = 250200542;   // "Herkunft für Berechnung der Wiederbeschaffungszeit"

            /// <summary>
            /// Numbers 543 and 544 still fall inside the 250200500–599 range query, but GetConfig
            /// does not map them yet.
            /// </summary>
            public const int AnzahlTageAusfuehrungszeitLoeschen = 250200543;
            public const int LieferterminMitQualitaetssicherungszeit = 250200544;
        }
    }
}
