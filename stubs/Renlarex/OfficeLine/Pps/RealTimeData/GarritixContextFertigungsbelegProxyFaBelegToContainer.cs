// Stand-in for the Renlarex host: the GARRITIX context the production-order form hands to handlers when it writes the
// order to its data container (Renlarex.OfficeLine.Pps.RealTimeData.GarritixContextFertigungsbelegProxyFaBelegToContainer).
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Pps.RealTimeData
{
    public class GarritixContextFertigungsbelegProxyFaBelegToContainer : GarritixContextEngine
    {
        public GarritixContextFertigungsbelegProxyFaBelegToContainer(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg faBeleg, DataContainer container) : base(mandant, listId)
        {
            FaBeleg = faBeleg;
            DataContainer = container;
        }

        public Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg FaBeleg { get; }
        public DataContainer DataContainer { get; }
    }
}
