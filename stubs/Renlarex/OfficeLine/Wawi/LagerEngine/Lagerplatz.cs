// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.Lagerplatz: a storage bin
// (ELBELORLagerplaetze.PlatzID) as the source or target of a stock booking.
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

        public string Kurzbezeichnung => _man.MainDevice.Lookup.GetString("Kurzbezeichnung", "ELBELORLagerplaetze", "Mandant = " + _man.Id + " AND PlatzID = " + PlatzHandle);

        public string Lagerkennung => _man.MainDevice.Lookup.GetString("Lagerkennung", "ELBELORLagerplaetze", "Mandant = " + _man.Id + " AND PlatzID = " + PlatzHandle);
    }
}
