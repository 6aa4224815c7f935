// Stand-in for the Renlarex host: the GARRITIX context of the stock movement data service (proxy) when it copies a batch row of its data container into the booking's batch entry
// (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine).
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class GarritixContextLagerbuchungProxyContainerChargeToLagerbuchungCharge : GarritixContextEngine
    {
        public GarritixContextLagerbuchungProxyContainerChargeToLagerbuchungCharge(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, ChargenEintragTransfer chargenEintragTransfer, DataContainer dataContainer) : base(mandant, listId)
        {
            ChargenEintragTransfer = chargenEintragTransfer;
            DataContainer = dataContainer;
        }

        public ChargenEintragTransfer ChargenEintragTransfer { get; }
        public DataContainer DataContainer { get; }
    }
}
