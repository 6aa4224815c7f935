// Stand-in for the Renlarex host: the GARRITIX context of the stock movement data service (proxy) when it copies its data container into the stock booking
// (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine).
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class GarritixContextLagerbuchungProxyContainerToLagerbuchung : GarritixContextEngine
    {
        public GarritixContextLagerbuchungProxyContainerToLagerbuchung(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, LagerplatzBuchung lagerplatzbuchung, DataContainer dataContainer) : base(mandant, listId)
        {
            Lagerplatzbuchung = lagerplatzbuchung;
            DataContainer = dataContainer;
        }

        public LagerplatzBuchung Lagerplatzbuchung { get; }
        public DataContainer DataContainer { get; }
    }
}
