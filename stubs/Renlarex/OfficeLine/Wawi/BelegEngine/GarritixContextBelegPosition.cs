// Stand-in for the Renlarex host: the GARRITIX context the document engine hands to handlers (Renlarex.OfficeLine.Wawi.BelegEngine.GarritixContextBelegPosition).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.Core.Data;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class GarritixContextBelegPosition : GarritixContextEngine
    {
        public GarritixContextBelegPosition(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, BelegPosition position) : base(mandant, listId) { BelegPosition = position; }

        public BelegPosition BelegPosition { get; }
        /// <summary>The document of the position.</summary>
        public Beleg Beleg => BelegPosition?.Parent;
    }
}
