// Stand-in for the Renlarex host: the GARRITIX context of a service call of the production-order form
// (Renlarex.OfficeLine.Pps.RealTimeData.GarritixContextFertigungsbelegHandlerDataServiceCall).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Pps.RealTimeData
{
    public class GarritixContextFertigungsbelegHandlerDataServiceCall : GarritixContextEngine
    {
        public GarritixContextFertigungsbelegHandlerDataServiceCall(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg faBeleg, string serviceCall) : base(mandant, listId)
        {
            FaBeleg = faBeleg;
            ServiceCall = serviceCall;
        }

        public Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg FaBeleg { get; }
        public string ServiceCall { get; }
    }
}
