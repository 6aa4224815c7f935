// Stand-in for the Renlarex host: a storage bin and the stock of one article on it
// (Renlarex.OfficeLine.Wawi.LagerEngine.Lagerplatz).
using System;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class Lagerplatz
    {
        private readonly Mandant _mandant;

        public Lagerplatz(Mandant mandant, DateTime datum)
        {
            _mandant = mandant;
            Datum = datum;
        }

        public DateTime Datum { get; }
        public int PlatzHandle { get; set; }
        public string Artikelnummer { get; private set; }
        public int AuspraegungsHandle { get; private set; }
        /// <summary>The article's stock on this bin after GetBestandArtikel.</summary>
        public decimal Bestand { get; private set; }

        public bool GetBestandArtikel(string artikelnummer, int auspraegungsHandle)
        {
            Artikelnummer = artikelnummer;
            AuspraegungsHandle = auspraegungsHandle;
            Bestand = _mandant.MainDevice.Lookup.Sum("Bestand", "ELBELORLagerplatzbestaende",
                "Mandant = " + _mandant.Id + " AND PlatzID = " + PlatzHandle + " AND Artikelnummer = " + Renlarex.Core.Tools.SqlStrings.ToSqlString(artikelnummer)
                + " AND AuspraegungID = " + auspraegungsHandle);
            return true;
        }
    }
}
