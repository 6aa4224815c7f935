// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.BelegEngine.GarritixContextBelegProxyAfterSave: the context after a document was saved.
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class GarritixContextBelegProxyAfterSave : GarritixContextEngine2
    {
        public GarritixContextBelegProxyAfterSave(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Beleg beleg) : base(mandant, listId) { Beleg = beleg; }

        public Beleg Beleg { get; }
    }
}
