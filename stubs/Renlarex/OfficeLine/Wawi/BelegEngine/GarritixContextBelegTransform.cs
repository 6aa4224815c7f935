// Stand-in for the Renlarex host: the GARRITIX context the document engine hands to handlers (Renlarex.OfficeLine.Wawi.BelegEngine.GarritixContextBelegTransform).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.Core.Data;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class GarritixContextBelegTransform : GarritixContextEngine2
    {
        public GarritixContextBelegTransform(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Beleg beleg, int quellbelegHandle) : base(mandant, listId)
        {
            Beleg = beleg;
            QuellbelegHandle = quellbelegHandle;
        }

        /// <summary>The new document being made from the source document.</summary>
        public Beleg Beleg { get; }
        public int QuellbelegHandle { get; }
    }
}
