// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.Tools.LagerHelper: lookups on storage bins.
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
