// Stand-in for the Renlarex host: the GARRITIX context the document engine hands to handlers (Renlarex.OfficeLine.Wawi.BelegEngine.GarritixContextBelegBeforeSave).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.Core.Data;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class GarritixContextBelegBeforeSave : GarritixContextEngine
    {
        public GarritixContextBelegBeforeSave(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Beleg beleg) : base(mandant, listId) { Beleg = beleg; }

        public Beleg Beleg { get; }
        /// <summary>Set by a handler: the host does not save the document.</summary>
        public bool DoNotSave { get; set; }
    }
}
