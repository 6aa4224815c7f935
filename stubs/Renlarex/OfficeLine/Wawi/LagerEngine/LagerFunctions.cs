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

        /// <summary>The withdrawal method of the article (ELBELORArtikel.Entnahmeverfahren, e.g. FIFO); empty when none is set.</summary>
        public string Entnahmeverfahren(object artikelnummer)
            => _man.MainDevice.Lookup.GetString("Entnahmeverfahren", "ELBELORArtikel", "Mandant = " + _man.Id + " AND Artikelnummer = '" + (Convert.ToString(artikelnummer) ?? string.Empty).Replace("'", "''") + "'");
    }
}
