// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.BelegEngine.GarritixContextBelegProxyAfterDelete: the context after a document was deleted.
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class GarritixContextBelegProxyAfterDelete : GarritixContextEngine2
    {
        public GarritixContextBelegProxyAfterDelete(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Beleg beleg) : base(mandant, listId) { Beleg = beleg; }

        public Beleg Beleg { get; }
    }
}
