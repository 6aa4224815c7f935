/*
 * Has the same fields as HistorieItem but no line export; each instance holds one history quantity
 * of an article variant with its groups and flags.
 */
using System;

namespace belnetor.AbsatzplanKI.Entities
{
    public class XmlExportHistorieItem
    {
        public XmlExportHistorieItem() { }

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
    }
}
