// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegProxyAfterLoad: the GARRITIX
// context the document proxy of the web entry hands to handlers after loading a document.
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace Renlarex.OfficeLine.Wawi.BelegProxyEngine
{
    public class GarritixContextBelegProxyAfterLoad : GarritixContextEngine
    {
        public GarritixContextBelegProxyAfterLoad(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Beleg beleg) : base(mandant, listId)
        {
            Beleg = beleg;
        }

        public Beleg Beleg { get; }
        /// <summary>Whether the loaded document may be edited; a handler sets false to open it read-only (156).</summary>
        public bool IstBearbeitbar { get; set; } = true;
    }
}
