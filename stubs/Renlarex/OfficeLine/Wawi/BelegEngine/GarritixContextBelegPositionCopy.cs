// Stand-in for the Renlarex host: the GARRITIX context the document engine hands to handlers (Renlarex.OfficeLine.Wawi.BelegEngine.GarritixContextBelegPositionCopy).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.Core.Data;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class GarritixContextBelegPositionCopy : GarritixContextEngine
    {
        public GarritixContextBelegPositionCopy(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, BelegPosition positionFrom, BelegPosition positionTo) : base(mandant, listId)
        {
            PositionFrom = positionFrom;
            PositionTo = positionTo;
        }

        public BelegPosition PositionFrom { get; }
        public BelegPosition PositionTo { get; }
        /// <summary>The document the values are copied into.</summary>
        public Beleg Beleg => PositionTo?.Parent ?? PositionFrom?.Parent;
    }
}
