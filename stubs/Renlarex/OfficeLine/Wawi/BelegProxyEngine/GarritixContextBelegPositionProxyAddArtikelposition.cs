// Stand-in for the Renlarex host: the GARRITIX context of the data service (proxy) when an article position is added
// (Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegPositionProxyAddArtikelposition).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace Renlarex.OfficeLine.Wawi.BelegProxyEngine
{
    public class GarritixContextBelegPositionProxyAddArtikelposition : GarritixContextEngine
    {
        public GarritixContextBelegPositionProxyAddArtikelposition(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, BelegPosition position) : base(mandant, listId) { Position = position; }

        public BelegPosition Position { get; }
        public Beleg Beleg => Position?.Parent;
    }
}
