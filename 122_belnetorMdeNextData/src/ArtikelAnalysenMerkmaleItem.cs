/*
 * Row of abaArtikelAnalysenMerkmale describing how one characteristic is set for an article
 * variant. Target and absolute min/max tolerance come as numeric, text and date properties side by
 * side. ArtikelAnalysenMerkmaleData.Get reads it and fills the extra AnalysenMerkmaleItem link.
 */
using System;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    public class ArtikelAnalysenMerkmaleItem
    {
        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public int MerkmalID { get; set; }
        public decimal? SollwertNum { get; set; }
        public decimal? ToleranzAbsolutMinNum { get; set; }
        public decimal? ToleranzAbsolutMaxNum { get; set; }
        public string SollwertText { get; set; }
        public string ToleranzAbsolutMinText { get; set; }
        public string ToleranzAbsolutMaxText { get; set; }
        public DateTime? SollwertDate { get; set; }
        public DateTime? ToleranzAbsolutMinDate { get; set; }
        public DateTime? ToleranzAbsolutMaxDate { get; set; }
        public short? AnalyseIntervall { get; set; }
        public short? AnalyseIntervallCounter { get; set; }
        public bool? Vererbbar { get; set; }
        public bool? MDE { get; set; }
        public bool MitBelegdruck { get; set; }
        public int AuspraegungID { get; set; }
        public string ArtMerkmal { get; set; }
        public short? AnalyseIntervallModus { get; set; }
        public short? PflichtwertModus { get; set; }
        public short? AnzeigeIndex { get; set; }
        public bool Aktiv { get; set; }
        /// <summary>
        /// This is not a column; it is set after the query by matching MerkmalID. The attribute
        /// keeps it out of the generated SQL.
        /// </summary>
        [SqlIgnoreProperty]
        public AnalysenMerkmaleItem AnalysenMerkmaleItem { get; set; }
    }
}
