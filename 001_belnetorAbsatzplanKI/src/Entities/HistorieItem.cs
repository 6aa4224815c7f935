/*
 * Carries one history quantity of an article variant, together with its group hierarchy, and turns
 * it into a delimited text line.
 */
using System;

namespace belnetor.AbsatzplanKI.Entities
{
    public class HistorieItem
    {
        public HistorieItem() { }

        public int ID;
        public string Artikelnummer;
        public int AuspraegungId;
        public string Artikelgruppe;
        public string Hauptartikelgruppe;
        public string Vaterartikelgruppe;
        public string Matchcode;
        public decimal MengeBasis;
        public bool Lagerfuehrung;
        public DateTime Datum;
        public string Monat;
        public string AuspraegungText;
        public bool Aktiv;

        #region ExportLine
        public string ExportLine(string separator)
        {
            // Writes nine fields and leaves out ID, Matchcode, Monat and AuspraegungText. Booleans
            // become -1 or 0 and the date becomes yyyy-MM-dd. The amount gets two decimals, and
            // any comma is swapped for a dot, so 12.5 under a German culture gives 12.50.
            return Artikelnummer + separator + $"{AuspraegungId}{separator}" + Hauptartikelgruppe + separator+ Vaterartikelgruppe + separator + Artikelgruppe + separator+ MengeBasis.ToString("0.00").Replace(",", ".") + separator + $"{(Lagerfuehrung ? -1 : 0)}{separator}" + Datum.ToString("yyyy-MM-dd") + separator + $"{(Aktiv ? -1 : 0)}";
        }
        #endregion
    }
}
