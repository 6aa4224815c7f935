// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.Lagerplatz: a storage bin
// (ELBELORLagerplaetze.PlatzID) as the source or target of a stock booking, and an article's stock on it.
using System;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class Lagerplatz
    {
        private readonly Mandant _man;

        public Lagerplatz(Mandant man, DateTime applikationsDatum)
        {
            _man = man;
            ApplikationsDatum = applikationsDatum;
        }

        public DateTime ApplikationsDatum { get; }
        public int PlatzHandle { get; set; }

        private string _kurzbezeichnung;
        public string Kurzbezeichnung { get => _kurzbezeichnung ?? KurzbezeichnungGelesen; set => _kurzbezeichnung = value; }
        private string KurzbezeichnungGelesen => _man.MainDevice.Lookup.GetString("Kurzbezeichnung", "ELBELORLagerplaetze", "Mandant = " + _man.Id + " AND PlatzID = " + PlatzHandle);

        public string Artikelnummer { get; private set; }
        public int AuspraegungsHandle { get; private set; }
        /// <summary>The article's stock on this bin after GetBestandArtikel.</summary>
        public decimal Bestand { get; private set; }

        /// <summary>Reads the stock of the article variant on this bin (all batches).</summary>
        public bool GetBestandArtikel(string artikelnummer, int auspraegungsHandle)
        {
            Artikelnummer = artikelnummer;
            AuspraegungsHandle = auspraegungsHandle;
            Bestand = _man.MainDevice.Lookup.Sum("Bestand", "ELBELORLagerplatzbestaende",
                "Mandant = " + _man.Id + " AND PlatzID = " + PlatzHandle + " AND Artikelnummer = " + Renlarex.Core.Tools.SqlStrings.ToSqlString(artikelnummer)
                + " AND AuspraegungID = " + auspraegungsHandle);
            return true;
        }

        public string Lagerkennung => _man.MainDevice.Lookup.GetString("Lagerkennung", "ELBELORLagerplaetze", "Mandant = " + _man.Id + " AND PlatzID = " + PlatzHandle);
    }
}
