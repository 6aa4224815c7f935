/*
 * Describes one article variant with its texts, group hierarchy, base quantity and first and last
 * dates, and renders it as a delimited line.
 */
using System;

namespace belnetor.AbsatzplanKI.Entities
{
    public class MapperItem
    {
        public MapperItem() { }

        public int ID;
        public string Artikelnummer;
        public int AuspraegungId;
        public string Matchcode;
        public string AuspraegungText;
        public string Hauptartikelgruppe;
        public string Vaterartikelgruppe;
        public string Artikelgruppe;
        public string Bezeichnung;
        public decimal MengeBasis;
        public bool Lagerfuehrung;
        public DateTime MinDatum;
        public DateTime MaxDatum;
        public bool Aktiv;

        #region ExportLine
        /// <summary>
        /// Writes all fourteen fields in declaration order. MengeBasis gets two decimals with a
        /// dot, booleans become -1 or 0, and both dates become yyyy-MM-dd, so Lagerfuehrung false
        /// with a MengeBasis of 3 gives 3.00 followed by 0.
        /// </summary>
        public string ExportLine(string separator)
        {
            return $"{ID}{separator}" + Artikelnummer + separator + $"{AuspraegungId}{separator}" + Matchcode + separator + AuspraegungText + separator + Hauptartikelgruppe + separator + Vaterartikelgruppe + separator + Artikelgruppe + separator + Bezeichnung + separator + MengeBasis.ToString("0.00").Replace(",", ".") + separator +$"{(Lagerfuehrung ? -1 : 0)}{separator}" + MinDatum.ToString("yyyy-MM-dd") + separator + MaxDatum.ToString("yyyy-MM-dd") + separator + $"{ (Aktiv ? -1 : 0)}";
        }
        #endregion
    }
}
