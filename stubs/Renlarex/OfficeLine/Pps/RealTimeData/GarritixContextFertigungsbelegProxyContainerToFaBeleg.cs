// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pps.RealTimeData.GarritixContextFertigungsbelegProxyContainerToFaBeleg: the
// GARRITIX context of the production-order proxy of the web entry when it copies the data container back into the order.
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using FaBelegType = Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg;

namespace Renlarex.OfficeLine.Pps.RealTimeData
{
    public class GarritixContextFertigungsbelegProxyContainerToFaBeleg : GarritixContextEngine
    {
        public GarritixContextFertigungsbelegProxyContainerToFaBeleg(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, FaBelegType faBeleg, DataContainer dataContainer) : base(mandant, listId)
        {
            FaBeleg = faBeleg;
            DataContainer = dataContainer;
        }

        public FaBelegType FaBeleg { get; }
        public DataContainer DataContainer { get; }
    }
}
