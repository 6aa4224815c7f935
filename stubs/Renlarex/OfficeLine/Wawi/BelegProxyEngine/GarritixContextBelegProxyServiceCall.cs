// Stand-in for the Renlarex host: the GARRITIX context the document engine hands to handlers (Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegProxyServiceCall).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.Core.Data;

namespace Renlarex.OfficeLine.Wawi.BelegProxyEngine
{
    public class GarritixContextBelegProxyServiceCall : GarritixContextEngine
    {
        public GarritixContextBelegProxyServiceCall(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Beleg beleg, string serviceCall) : base(mandant, listId)
        {
            Beleg = beleg;
            ServiceCall = serviceCall;
        }

        public Beleg Beleg { get; }
        public string ServiceCall { get; }
        /// <summary>The parameters of the call (FunctionCallParameter1 …).</summary>
        public Renlarex.Shared.RealTimeData.Common.NamedParameters NamedParameters { get; } = new Renlarex.Shared.RealTimeData.Common.NamedParameters();
    }
}
