// Stand-in for the Renlarex host: stock helpers (Renlarex.OfficeLine.Wawi.Tools.LagerHelper; 011 names it so, 188 imports both
// Wawi.Tools and Wawi.LagerEngine).
using System;
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.Tools
{
    public static class LagerHelper
    {
        /// <summary>The short name of bin <paramref name="platzId"/> (ELBELORLagerplaetze.Kurzbezeichnung, what the callers
        /// put into LagerPosition.Kurzbezeichnung); "*" for bin 0 or an unknown bin.</summary>
        public static string GetLagerkennung(Mandant man, int platzId)
        {
            var name = man.MainDevice.Lookup.GetString("Kurzbezeichnung", "ELBELORLagerplaetze", "Mandant = " + man.Id + " AND PlatzID = " + platzId, string.Empty);
            return string.IsNullOrEmpty(name) ? "*" : name;
        }
    }
}
