// Stand-in for the Renlarex host: stock helpers (Renlarex.OfficeLine.Wawi.LagerEngine.LagerHelper).
using System;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public static class LagerHelper
    {
        /// <summary>The short name of a bin (ELBELORLagerplaetze.Kurzbezeichnung); "*" for bin 0 or an unknown bin.</summary>
        public static string GetLagerkennung(Mandant mandant, int platzHandle)
        {
            var name = mandant.MainDevice.Lookup.GetString("Kurzbezeichnung", "ELBELORLagerplaetze", "Mandant = " + mandant.Id + " AND PlatzID = " + platzHandle, string.Empty);
            return string.IsNullOrEmpty(name) ? "*" : name;
        }
    }
}
