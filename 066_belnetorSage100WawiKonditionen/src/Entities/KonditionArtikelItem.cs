/*
 * Holds one item row of a condition, naming an item group, item number or variant that the
 * condition covers, together with its optional tier price, tier discount or special price.
 */
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Konditionen.Entities
{
    public class KonditionArtikelItem
    {
        public short Mandant { get; set; }

        public int KonditionID { get; set; }

        public string Hauptartikelgruppe { get; set; }

        public string Vaterartikelgruppe { get; set; }

        public string Artikelgruppe { get; set; }

        public string Artikelnummer { get; set; }

        public string AuspraegungID { get; set; }

        public decimal? StaffelPreis { get; set; }

        public decimal? StaffelRabatt { get; set; }

        public decimal? SonderPreis { get; set; }

        public KonditionArtikelItem Clone()
        {
            // Every field is a value type or a string, so the memberwise copy shares no mutable
            // state.
            return (KonditionArtikelItem)MemberwiseClone();
        }
    }
}
