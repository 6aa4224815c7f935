// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pps.RealTimeData.GarritixContextFertigungsbelegHandlerDataServiceCall:
// the GARRITIX context of a service call of the production-order entry (the call's name and the order).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using FaBelegType = Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg;

namespace Renlarex.OfficeLine.Pps.RealTimeData
{
    public class GarritixContextFertigungsbelegHandlerDataServiceCall : GarritixContextEngine
    {
        public GarritixContextFertigungsbelegHandlerDataServiceCall(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, FaBelegType faBeleg, string serviceCall) : base(mandant, listId)
        {
            FaBeleg = faBeleg;
            ServiceCall = serviceCall;
        }

        public FaBelegType FaBeleg { get; }
        public string ServiceCall { get; }
    }
}
