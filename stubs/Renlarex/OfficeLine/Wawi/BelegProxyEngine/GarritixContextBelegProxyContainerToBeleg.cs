// Stand-in for the Renlarex host: the GARRITIX context the document engine hands to handlers (Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegProxyContainerToBeleg).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.Core.Data;

namespace Renlarex.OfficeLine.Wawi.BelegProxyEngine
{
    public class GarritixContextBelegProxyContainerToBeleg : GarritixContextEngine
    {
        public GarritixContextBelegProxyContainerToBeleg(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Beleg beleg, DataContainer container) : base(mandant, listId)
        {
            Beleg = beleg;
            DataContainer = container;
        }

        public Beleg Beleg { get; }
        /// <summary>The data container (document head) read into the document.</summary>
        public DataContainer DataContainer { get; }
    }
}
