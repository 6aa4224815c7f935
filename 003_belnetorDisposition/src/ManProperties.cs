namespace belnetor.Disposition
{
    /// <summary>
    /// Property numbers of the client settings in ELBELORMandanten. The 2502005xx values fall in the
    /// range that MandantPropertiesData reads in one query; the 2502078xx values lie outside it and
    /// are read separately.
    /// </summary>
    internal class ManProperties
    {
        public const int PlanermittlungAufBasis = 250200501;                     // "Planermittlung auf Basis"
        public const int HistorischeAbgaenge = 250200502;                        // "Historische Abgänge"
        public const int Planungszyklus = 250200503;                             // "Planungszyklus"
        public const int WarnzeitraumBlau = 250200504;                           // "Warnzeitraum 'blaue Liste'"
        public const int SicherheitsbestandBeruecksichtigen = 250200505;         // "Sicherheitsbestand berücksichtigen"
        public const int MindestbestandBeruecksichtigen = 250200506;             // "Mindestbestand berücksichtigen"
        public const int Beschaffungszyklus = 250200507;                         // "Beschaffungszyklus"
        public const int InaktiveArtikel = 250200508;                            // "Nicht disponierende Artikel"
        public const int Statistikzeitraum = 250200509;                          // "Statistikzeitraum (Mo-So)"
        public const int StandardabweichungZeitraum = 250200510;                 // "Herkunft für Berechnung Standardabw."
        public const int StandardabweichungDatenherkunft = 250200511;            // "Standardabweichung aus"
        public const int AbcAnalyseArtikelA = 250200512;                         // "ABC-Analyse: Artikel A"
        public const int AbcAnalyseArtikelB = 250200513;                         // "ABC-Analyse: Artikel B"
        /// <summary>
        /// X and Y are numbered after 250200521, so their order here does not follow their numbers.
        /// </summary>
        public const int AbcAnalyseArtikelX = 250200522;                         // "ABC-Analyse: Planungsgenauigkeit X"
       public const int AbcAnalyseArtikelY = 250200523;                         // "ABC-Analyse: Planungsgenauigkeit Y"
        public const int AbcAnalyseVkMitRessourcen = 250200514;                  // "Ressourcenbedarf mit einbeziehen"
        public const int PlanAusVkGewichtung = 250200515;                        // "Gewichtung aktuelles Jahr"
        public const int StandortBeruecksichtigen = 250200516;                   // "Standort berücksichtigen"
        public const int PlanAusVkTrend = 250200518;                             // "Trend aktuelles Jahr"
        public const int PlanAusVkWachstumsFaktor = 250200519;                   // "Wachstumsfaktor"
        public const int PlanAusVkSaisonfaktorGlaetten = 250200520;              // "Ausgleich von Saisonfaktoren glätten"
        public const int GrundartikelAnzeigen = 250200521;                       // "Grundartikel im Bestandsnachweis anzeigen"
  
        /// <summary>
        /// Numbers 250200517, 250200534 and 250200535 have no constant here.
        /// </summary>
        public const int SicherheitsbestandABCHerkunft = 250200524;        // "Herkunft für Sicherheitsbestandsberechnung der ABC Artikel 'A' und 'B'"

        public const int AutomatischeWBZausWareneingangAnzahl = 250200525;       // "Automatische WBZ aus Wareneingang (Anzahl)"
        public const int TagBzwWochendatenEinschalten = 250200526;               // "Tag- bzw. Wochendaten einschalten"

        public const int EKBelegKennzeichen = 250200527;                         // "Einkaufsbelegkennzeichen"
        public const int MhdAusschliessen = 250200528;                           // "Zugänge mit MHD-Status ignorieren"

        public const int WBZRahmen = 250200529;                                  // "Ggfs. Wiederbeschaffungszeit begrenzen (Tage von/bis)"
        public const int PPPSWiederbeschaffungszeit = 250200530;                 // "Plan-WBZ aus PPS-Belegen erstellen"

        public const int SaisonfaktorBezug = 250200531;                          // "Saisonfaktoren beziehen sich auf"
        public const int SaisonfaktorZeitraum = 250200532;                       // "Saisonfaktoren aus (Monate)"
        public const int SaisonfaktorHerkunft = 250200533;                       // "Herkunft für Berechnung Saisonfaktoren" 

        public const int PlanAusVkHerkunft = 250200536;                          // "Herkunft für Bedarfsermittlung"

        public const int VKBelegKennzeichen = 250200537;                         // "Verkaufsbelegkennzeichen"
        public const int PrioritätVerwenden = 250200538;                         // "Priorität vom Zugang aus PPS-Beleg verwenden"
        public const int Restlaufzeit = 250200539;                               // "Restlaufzeit von Fertigmeldungsmaterial"
        public const int ArtikelBewegungenPPSberücksichtigen = 250200540;                       // "Artikel-Abgänge aus PPS-Belegen mit berücksichtigen"
        /// <summary>
        /// Used as a key only; the number alone defines it.
        /// </summary>
        public const int MaterialOhneFertigmeldung = 250200541;
        public const int HerkunftWiederbeschaffungszeit = 250200542;   // "Herkunft für Berechnung der Wiederbeschaffungszeit"

        /// <summary>
        /// Stored as a bit and read through GetShortValue, defaulting to WBZNachVerfuegbarkeit.
        /// </summary>
        public const int TerminierungNachWBZ = 250207813; // bit
        /// <summary>
        /// The two buffer times are 250207815 and 250207816, so they are read as a min/max range of
        /// two properties; putting a property between them would pull it into that query.
        /// </summary>
        public const int TerminierungVorPufferzeit = 250207815; // smallint
        public const int TerminierungNachPufferzeit = 250207816; // smallint
        /// <summary>
        /// Lies between TerminierungNachWBZ and the buffer times, but its number is below
        /// 250207815, so the buffer query does not read it.
        /// </summary>
        public const int TerminierungsArt = 250207814;
    }
}
