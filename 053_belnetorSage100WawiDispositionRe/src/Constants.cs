
/*
 * Holds string constants in nested structs BelegAufteilen, BelegAufteilenPos and
 * MandantenProperties under DatenstrukturFelder, reached by type name without any instance.
 * Constants is partial, and the MengenaufteilungLieferterminModus enum belongs to the same class.
 * Every value equals its constant's name, except three MandantenProperties entries noted below.
 */
namespace belnetor.Sage100.Wawi.Disposition.RealTimeData
{
    public static partial class Constants
    {
        /// <summary>
        /// Const strings are copied into every assembly compiled against them. Changing a value
        /// therefore requires rebuilding those assemblies as well.
        /// </summary>
        public struct DatenstrukturFelder
        {
            public struct BelegAufteilen
            {
                /// <summary>
                /// Renaming a constant keeps its key text. Editing the value changes the key for
                /// every user of the constant.
                /// </summary>
                public const string RecordId = "RecordId";
                public const string Belegjahr = "Belegjahr";
                public const string Belegdatum = "Belegdatum";
                public const string Benutzer = "Benutzer";
                public const string Standort = "Standort";
                public const string Artikelnummer = "Artikelnummer";
                public const string ArtikelMatchcode = "ArtikelMatchcode";
                public const string AuspraegungID = "AuspraegungID";
                public const string AuspraegungText = "AuspraegungText";
                public const string Belegkennzeichen = "Belegkennzeichen";
                public const string DezimalstellenBasis = "DezimalstellenBasis";
                public const string DezimalstellenEK = "DezimalstellenEK";
                /// <summary>
                /// Disponieren has the same text as the field the AppLibraryCalls classes write by
                /// string literal. Those classes are therefore unaffected by changes here.
                /// </summary>
                public const string Disponieren = "Disponieren";
                public const string DisponierenEK = "DisponierenEK";
                public const string Erfassungsart = "Erfassungsart";
                public const string Lieferant = "Lieferant";
                public const string LieferantMatchcode = "LieferantMatchcode";
                /// <summary>
                /// Only the key text; the MengenaufteilungLieferterminModus enum in this class is
                /// not linked to it by code.
                /// </summary>
                public const string LieferterminModus = "LieferterminModus";
                /// <summary>
                /// Same text as the divisor column the AppLibraryCalls classes read by literal.
                /// </summary>
                public const string UmrechnungsfaktorEK = "UmrechnungsfaktorEK";
                public const string UmrechnungsfaktorVPEK = "UmrechnungsfaktorVPEK";
                public const string Mindestbestellmenge = "Mindestbestellmenge";
                public const string Gebindemenge = "Gebindemenge";
                public const string AnzahlBelege = "AnzahlBelege";
                public const string SessionId = "SessionId";
                public const string Dispostapel = "Dispostapel";
                /// <summary>
                /// GebindeFaktorBeruecksichtigen and MindestBestellMengeBeruecksichtigen have no
                /// counterpart in BelegAufteilenPos, unlike Gebindemenge and Mindestbestellmenge.
                /// </summary>
                public const string GebindeFaktorBeruecksichtigen = "GebindeFaktorBeruecksichtigen";
                public const string MindestBestellMengeBeruecksichtigen = "MindestBestellMengeBeruecksichtigen";
                public const string Canceled = "Canceled";
                public const string CanceledMessage = "CanceledMessage";
                public const string Positionen = "Positionen";
                public const string Bag = "Bag";
            }

            /// <summary>
            /// Shares seven identically spelled keys with BelegAufteilen: DezimalstellenBasis,
            /// DezimalstellenEK, UmrechnungsfaktorEK, UmrechnungsfaktorVPEK, Mindestbestellmenge,
            /// Gebindemenge and Bag. They are separate constants, so editing one group leaves the
            /// other unchanged. Liefertermin, MengeBasis and MengeEK appear only here.
            /// </summary>
            public struct BelegAufteilenPos
            {
                public const string DezimalstellenBasis = "DezimalstellenBasis";
                public const string DezimalstellenEK = "DezimalstellenEK";
                public const string Liefertermin = "Liefertermin";
                public const string MengeBasis = "MengeBasis";
                public const string MengeEK = "MengeEK";
                public const string UmrechnungsfaktorEK = "UmrechnungsfaktorEK";
                public const string UmrechnungsfaktorVPEK = "UmrechnungsfaktorVPEK";
                public const string Mindestbestellmenge = "Mindestbestellmenge";
                public const string Gebindemenge = "Gebindemenge";

                public const string Bag = "Bag";
            }  
            
            /// <summary>
            /// Mandant-level keys. Unlike the groups above, three values here differ from their
            /// constant names.
            /// </summary>
            public struct MandantenProperties
            {
                public const string Mandant = "Mandant";
                public const string MandantBezeichnung = "MandantBezeichnung";
                public const string HinweisText = "HinweisText";
                public const string PlanermittlungAufBasisBitAbsatzplanung = "PlanermittlungAufBasisBitAbsatzplanung";
                /// <summary>
                /// The key text ends in RV, while the constant name ends in Rv.
                /// </summary>
                public const string PlanermittlungAufBasisBitOffeneRv = "PlanermittlungAufBasisBitOffeneRV";
                /// <summary>
                /// Name and value share the spelling Aftraege. Callers use the name and consumers
                /// of the key use the value, so the two change independently.
                /// </summary>
                public const string PlanermittlungAufBasisBitOffeneAftraege = "PlanermittlungAufBasisBitOffeneAftraege";
                public const string PlanermittlungAufBasisBitOffeneAftraegeAktion = "PlanermittlungAufBasisBitOffeneAftraegeAktion";
                public const string PlanermittlungAufBasisBitFertigungsbedarf =
                    "PlanermittlungAufBasisBitFertigungsbedarf";

                public const string PlanermittlungAufBasisBitsValue = "PlanermittlungAufBasisBitsValue";
                public const string Anzeigemodus = "Anzeigemodus";
                public const string EKBelegKennzeichen = "EKBelegKennzeichen";
                public const string VKBelegKennzeichen = "VKBelegKennzeichen";
                public const string MHDausschliessen = "MHDausschliessen";
                public const string WBZRahmen = "WBZRahmen";
                public const string AutomatischeWbzAusWareneingang = "AutomatischeWbzAusWareneingang";
                /// <summary>
                /// The constant name starts with PPPS, but the key text starts with Pps.
                /// </summary>
                public const string PPPSWiederbeschaffungszeit = "PpsWiederbeschaffungszeit";
                public const string HistorischeAbgaenge = "HistorischeAbgaenge";
                public const string Planungszyklus = "Planungszyklus";
                public const string WarnzeitraumBlau = "WarnzeitraumBlau";
                public const string SicherheitsbestandBeruecksichtigen = "SicherheitsbestandBeruecksichtigen";
                public const string MindestbestandBeruecksichtigen = "MindestbestandBeruecksichtigen";
                public const string Beschaffungszyklus = "Beschaffungszyklus";
                public const string InaktiveArtikel = "InaktiveArtikel";
                public const string Statistikzeitraum = "Statistikzeitraum";
                public const string StandardabweichungZeitraum = "StandardabweichungZeitraum";
                public const string StandardabweichungDatenherkunft = "StandardabweichungDatenherkunft";
                public const string AbcAnalyseArtikelA = "AbcAnalyseArtikelA";
                public const string AbcAnalyseArtikelB = "AbcAnalyseArtikelB";
                public const string AbcAnalyseArtikelX = "AbcAnalyseArtikelX";
                public const string AbcAnalyseArtikelY = "AbcAnalyseArtikelY";
                public const string AbcAnalyseVkMitRessourcen = "AbcAnalyseVkMitRessourcen";
                public const string PlanAusVkGewichtung = "PlanAusVkGewichtung";
                /// <summary>
                /// Key text only. DisDispoBestandBelege reads its Standort switch by a numeric
                /// property id, not through this constant.
                /// </summary>
                public const string StandortBeruecksichtigen = "StandortBeruecksichtigen";
                public const string WbzQszBeruecksichtigen = "WbzQszBeruecksichtigen";
                public const string PlanAusVkTrend = "PlanAusVkTrend";
                public const string PlanAusVkWachstumsFaktor = "PlanAusVkWachstumsFaktor";
                public const string PlanAusVkSaisonfaktorGlaetten = "PlanAusVkSaisonfaktorGlaetten";
                public const string GrundartikelAnzeigen = "GrundartikelAnzeigen";
                /// <summary>
                /// The key text writes ABC in capitals, while the constant name uses Abc.
                /// </summary>
                public const string SicherheitsbestandAbcHerkunft = "SicherheitsbestandABCHerkunft";
                public const string SaisonfaktorBezug = "SaisonfaktorBezug";
                public const string SaisonfaktorZeitraum = "SaisonfaktorZeitraum";
                public const string SaisonfaktorHerkunft = "SaisonfaktorHerkunft";
                public const string PlanAusVkHerkunft = "PlanAusVkHerkunft";
                public const string TerminierungsArt = "TerminierungsArt";
                public const string AbcHerkunft = "AbcHerkunft";
                public const string PrioritaetVerwenden = "PrioritaetVerwenden";
                public const string Restlaufzeit = "Restlaufzeit";
                public const string MaterialOhneFertigmeldung = "MaterialOhneFertigmeldung";
                public const string HerkunftWiederbeschaffungszeit = "HerkunftWiederbeschaffungszeit";
                public const string AnzahlTageAusfuehrungszeitLoeschen = "AnzahlTageAusfuehrungszeitLoeschen";
               


            }
        }


    }
}
