// Stand-in for the Renlarex host: the GARRITIX context of the data service (proxy) before a document is saved
// (Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegProxyBeforeSave); a handler sets Cancel to stop the save.
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace Renlarex.OfficeLine.Wawi.BelegProxyEngine
{
    public class GarritixContextBelegProxyBeforeSave : GarritixContextEngine
    {
        public GarritixContextBelegProxyBeforeSave(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Beleg beleg) : base(mandant, listId) { Beleg = beleg; }

        public Beleg Beleg { get; }
    }
}
