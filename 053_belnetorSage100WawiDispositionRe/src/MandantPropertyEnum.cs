// Own missing class of the Disposition RealTimeData plug-in (053), named by its settings code: the numbers of the company
// settings of material planning by name; the numbers are 052's ManPropDisposition constants (Wiederbeschaffungszeit is the
// PPS lead time there).
namespace belnetor.Sage100.Wawi.Disposition.RealTimeData
{
    /// <summary>
    /// Only a container for the nested enum, so callers write
    /// MandantPropertyEnum.Disposition.&lt;Name&gt;.
    /// </summary>
    public static class MandantPropertyEnum
    {
        /// <summary>
        /// Each member takes its number explicitly from the ManPropDisposition constant it names.
        /// Reordering or inserting members therefore shifts no values, and the numbers follow those
        /// constants on each build. Enum initializers must be constant expressions implicitly
        /// convertible to int, so every ManPropDisposition member used here has to be such a
        /// constant.
        /// </summary>
        public enum Disposition
        {
            /// <summary>
            /// The members are listed in ordinal name order, with upper case before lower case,
            /// which is why MHDausschliessen comes before MaterialOhneFertigmeldung. Only the name
            /// and the referenced constant matter; the position in the list does not.
            /// </summary>
            AbcAnalyseArtikelA = ManPropDisposition.AbcAnalyseArtikelA,
            AbcAnalyseArtikelB = ManPropDisposition.AbcAnalyseArtikelB,
            AbcAnalyseArtikelX = ManPropDisposition.AbcAnalyseArtikelX,
            AbcAnalyseArtikelY = ManPropDisposition.AbcAnalyseArtikelY,
            AbcAnalyseVkMitRessourcen = ManPropDisposition.AbcAnalyseVkMitRessourcen,
            AbcHerkunft = ManPropDisposition.AbcHerkunft,
            AnzahlTageAusfuehrungszeitLoeschen = ManPropDisposition.AnzahlTageAusfuehrungszeitLoeschen,
            Anzeigemodus = ManPropDisposition.Anzeigemodus,
            AutomatischeWbzAusWareneingang = ManPropDisposition.AutomatischeWbzAusWareneingang,
            Beschaffungszyklus = ManPropDisposition.Beschaffungszyklus,
            /// <summary>
            /// The EK and VK document-kind settings are separate members with separate numbers, and
            /// each is taken from its own constant.
            /// </summary>
            EKBelegKennzeichen = ManPropDisposition.EKBelegKennzeichen,
            GrundartikelAnzeigen = ManPropDisposition.GrundartikelAnzeigen,
            /// <summary>
            /// This setting reads the same-named constant. It should not be mixed up with
            /// Wiederbeschaffungszeit at the end, which maps to a differently named constant.
            /// </summary>
            HerkunftWiederbeschaffungszeit = ManPropDisposition.HerkunftWiederbeschaffungszeit,
            HistorischeAbgaenge = ManPropDisposition.HistorischeAbgaenge,
            InaktiveArtikel = ManPropDisposition.InaktiveArtikel,
            MHDausschliessen = ManPropDisposition.MHDausschliessen,
            MaterialOhneFertigmeldung = ManPropDisposition.MaterialOhneFertigmeldung,
            MindestbestandBeruecksichtigen = ManPropDisposition.MindestbestandBeruecksichtigen,
            PlanAusVkGewichtung = ManPropDisposition.PlanAusVkGewichtung,
            PlanAusVkHerkunft = ManPropDisposition.PlanAusVkHerkunft,
            PlanAusVkSaisonfaktorGlaetten = ManPropDisposition.PlanAusVkSaisonfaktorGlaetten,
            PlanAusVkTrend = ManPropDisposition.PlanAusVkTrend,
            PlanAusVkWachstumsFaktor = ManPropDisposition.PlanAusVkWachstumsFaktor,
            PlanermittlungAufBasis = ManPropDisposition.PlanermittlungAufBasis,
            Planungszyklus = ManPropDisposition.Planungszyklus,
            PrioritaetVerwenden = ManPropDisposition.PrioritaetVerwenden,
            Restlaufzeit = ManPropDisposition.Restlaufzeit,
            SaisonfaktorBezug = ManPropDisposition.SaisonfaktorBezug,
            SaisonfaktorHerkunft = ManPropDisposition.SaisonfaktorHerkunft,
            SaisonfaktorZeitraum = ManPropDisposition.SaisonfaktorZeitraum,
            SicherheitsbestandABCHerkunft = ManPropDisposition.SicherheitsbestandABCHerkunft,
            SicherheitsbestandBeruecksichtigen = ManPropDisposition.SicherheitsbestandBeruecksichtigen,
            StandardabweichungDatenherkunft = ManPropDisposition.StandardabweichungDatenherkunft,
            StandardabweichungZeitraum = ManPropDisposition.StandardabweichungZeitraum,
            StandortBeruecksichtigen = ManPropDisposition.StandortBeruecksichtigen,
            Statistikzeitraum = ManPropDisposition.Statistikzeitraum,
            TerminierungsArt = ManPropDisposition.TerminierungsArt,
            VKBelegKennzeichen = ManPropDisposition.VKBelegKennzeichen,
            WBZRahmen = ManPropDisposition.WBZRahmen,
            WarnzeitraumBlau = ManPropDisposition.WarnzeitraumBlau,
            /// <summary>
            /// This is the one member whose name differs from its source constant: it takes the
            /// value of PPPSWiederbeschaffungszeit. Enum.ToString or parsing by name therefore uses
            /// "Wiederbeschaffungszeit", never the constant's own name.
            /// </summary>
            Wiederbeschaffungszeit = ManPropDisposition.PPPSWiederbeschaffungszeit
        }
    }
}
