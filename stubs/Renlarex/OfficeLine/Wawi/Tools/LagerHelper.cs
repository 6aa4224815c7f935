// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.Tools.LagerHelper: lookups on storage bins.
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.Tools
{
    public static class LagerHelper
    {
        /// <summary>The storage location (Lagerkennung) of bin <paramref name="platzId"/>; empty when unknown.</summary>
        public static string GetLagerkennung(Mandant man, int platzId)
            => man.MainDevice.Lookup.GetString("Lagerkennung", "ELBELORLagerplaetze", "Mandant = " + man.Id + " AND PlatzID = " + platzId);
    }
}
