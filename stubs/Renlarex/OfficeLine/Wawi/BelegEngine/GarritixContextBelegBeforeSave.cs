// Stand-in for the Renlarex host: the GARRITIX context the document engine hands to handlers (Renlarex.OfficeLine.Wawi.BelegEngine.GarritixContextBelegBeforeSave).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.Core.Data;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    // a document context (the conditions, 067, read BelegBeforeSave as one)
    public class GarritixContextBelegBeforeSave : GarritixContextBeleg
    {
        public GarritixContextBelegBeforeSave(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Beleg beleg) : base(mandant, listId, beleg) { Beleg = beleg; }

        public new Beleg Beleg { get; }
        /// <summary>Set by a handler: the engine does not save the document.</summary>
        public bool DoNotSave { get; set; }
        /// <summary>Set by a handler: the text the engine shows when it does not save (102).</summary>
        public string Message { get; set; }
    }
}
