/*
 * Filter input for the statistic query. String ranges and hierarchy values apply only when not
 * null or whitespace, dates only when Info.IsNullOrEmpty does not report them empty, and
 * comparison dates only while Vergleichsdatum is true.
 */
using System;

namespace belnetor.Sage100.Wawi.Kundenhierarchie.Entities
{
    public class KundenhierarchieRequestPropItem
    {
        public DateTime DatumVon;
        public DateTime DatumBis;
        public bool Vergleichsdatum;
        public DateTime VergleichsdatumVon;
        public DateTime VergleichsdatumBis;
        public string KundeVon;
        public string KundeBis;
        public string KundengruppeVon;
        public string KundengruppeBis;
        public string ArtikelnummerVon;
        public string ArtikelnummerBis;
        public string Inlet;
        public string Kontor;
        public string Zentrale;
        public string IntZentrale;
        public string ArtikelgruppeVon;
        public string ArtikelgruppeBis;
    }
}
