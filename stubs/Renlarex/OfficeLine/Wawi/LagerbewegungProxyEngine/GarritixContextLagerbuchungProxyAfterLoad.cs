// Stand-in for the Renlarex host: the GARRITIX context of the stock movement data service (proxy) after it loaded a stock booking
// (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class GarritixContextLagerbuchungProxyAfterLoad : GarritixContextEngine
    {
        public GarritixContextLagerbuchungProxyAfterLoad(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, LagerplatzBuchung lagerplatzBuchung) : base(mandant, listId)
        {
            LagerplatzBuchung = lagerplatzBuchung;
        }

        public LagerplatzBuchung LagerplatzBuchung { get; }
    }
}
