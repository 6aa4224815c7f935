/*
 * Maps one row of the special discount table by column name. Unlike the special price item, it has
 * no price and no unit factors; Rabatt is its only value.
 */
using System;

namespace belnetor.ErwKundLiefPflege.ErwPreiserfassung
{
    /// <summary>
    /// A special discount of an account for an article (row of abaErwPreiserfassungSonderrabatte).
    /// </summary>
    public class SonderrabatteItem
    {
        public short Mandant { get; set; }
        public int ID { get; set; }
        public string Kto { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public int PreislisteID { get; set; }
        public DateTime? DatumVon { get; set; }
        public DateTime? DatumBis { get; set; }
        public int? KalenderwocheVon { get; set; }
        public int? KalenderwocheBis { get; set; }
        /// <summary>
        /// The line query reads null as 0 through ISNULL, so a row with no quantity step applies
        /// from any quantity.
        /// </summary>
        public decimal? AbMengeBasis { get; set; }
        public decimal? Rabatt { get; set; }
    }
}
