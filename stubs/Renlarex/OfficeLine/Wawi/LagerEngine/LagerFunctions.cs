// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.LagerFunctions: stock lookups of the engine.
using System;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class LagerFunctions
    {
        private readonly Mandant _man;

        public LagerFunctions(Mandant man, DateTime applikationsDatum, short mandantenJahr)
        {
            _man = man;
        }

        /// <summary>The first bin of the main goods-receipt store (ELBELORLagerorte.IstHauptWELager); 0 when none.</summary>
        public int HauptWareneingangsLagerplatz() => HauptLagerplatz("IstHauptWELager");

        /// <summary>The first bin of the main goods-issue store (ELBELORLagerorte.IstHauptWALager); 0 when none.</summary>
        public int HauptWarenausgangsLagerplatz() => HauptLagerplatz("IstHauptWALager");

        private int HauptLagerplatz(string kennzeichen)
            => Convert.ToInt32(_man.MainDevice.Lookup.GetValue("MIN(p.PlatzID)", "ELBELORLagerplaetze p JOIN ELBELORLagerorte o ON o.Mandant = p.Mandant AND o.Lagerkennung = p.Lagerkennung",
                "p.Mandant = " + _man.Id + " AND o." + kennzeichen + " = 1") ?? 0);

        /// <summary>The withdrawal method of the article (ELBELORArtikel.Entnahmeverfahren, e.g. FIFO); empty when none is set.</summary>
        public string Entnahmeverfahren(object artikelnummer)
            => _man.MainDevice.Lookup.GetString("Entnahmeverfahren", "ELBELORArtikel", "Mandant = " + _man.Id + " AND Artikelnummer = '" + (Convert.ToString(artikelnummer) ?? string.Empty).Replace("'", "''") + "'");
    }
}
