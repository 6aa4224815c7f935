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

        public Beleg Beleg { get; private set; }
        public string ServiceCall { get; }
        /// <summary>The parameters the client passed with the service call.</summary>
        public Renlarex.Shared.RealTimeData.Common.NamedParameters NamedParameters { get; set; } = new Renlarex.Shared.RealTimeData.Common.NamedParameters();

        /// <summary>Replaces the context's document by a new one of the given kind and document type.</summary>
        public void CreateNewBeleg(Renlarex.OfficeLine.Wawi.Tools.Erfassungsart erfassungsart, string kennzeichen, System.DateTime belegdatum, short belegjahr)
        {
            Beleg = new Beleg(Mandant, erfassungsart);
            Beleg.Initialize(kennzeichen, belegdatum, belegjahr);
        }
    }
}
