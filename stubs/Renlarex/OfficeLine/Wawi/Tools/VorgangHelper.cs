// Stand-in for the Renlarex host: process (Vorgang) helpers (Renlarex.OfficeLine.Wawi.Tools.VorgangHelper).
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Wawi.Tools
{
    public static class VorgangHelper
    {
        public static string GetVKVorgangsMatchcode(Mandant man, int vorId) => man.MainDevice.Lookup.GetString("Matchcode", "KHKVKVorgaenge", "Mandant = " + man.Id + " AND VorID = " + vorId);
        public static string GetEKVorgangsMatchcode(Mandant man, int vorId) => man.MainDevice.Lookup.GetString("Matchcode", "KHKEKVorgaenge", "Mandant = " + man.Id + " AND VorID = " + vorId);
    }
}
