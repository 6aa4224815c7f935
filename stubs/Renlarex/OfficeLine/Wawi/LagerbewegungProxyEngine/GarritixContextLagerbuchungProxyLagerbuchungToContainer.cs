// Stand-in for the Renlarex host: the GARRITIX context of the stock movement data service (proxy) when it copies the stock booking into its data container
// (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine).
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class GarritixContextLagerbuchungProxyLagerbuchungToContainer : GarritixContextEngine
    {
        public GarritixContextLagerbuchungProxyLagerbuchungToContainer(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, LagerplatzBuchung lagerplatzbuchung, DataContainer dataContainer) : base(mandant, listId)
        {
            Lagerplatzbuchung = lagerplatzbuchung;
            DataContainer = dataContainer;
        }

        public LagerplatzBuchung Lagerplatzbuchung { get; }
        public DataContainer DataContainer { get; }
    }
}
