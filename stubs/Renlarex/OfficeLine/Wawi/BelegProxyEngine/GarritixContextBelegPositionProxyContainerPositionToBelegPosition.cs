// Stand-in for the Renlarex host: the GARRITIX context the document engine hands to handlers (Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegPositionProxyContainerPositionToBelegPosition).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.Core.Data;

namespace Renlarex.OfficeLine.Wawi.BelegProxyEngine
{
    public class GarritixContextBelegPositionProxyContainerPositionToBelegPosition : GarritixContextEngine
    {
        public GarritixContextBelegPositionProxyContainerPositionToBelegPosition(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, BelegPosition position, DataContainer container) : base(mandant, listId)
        {
            Position = position;
            DataContainerPosition = container;
        }

        public BelegPosition Position { get; }
        /// <summary>The document of the position.</summary>
        public Beleg Beleg => Position?.Parent;
        public DataContainer DataContainerPosition { get; }
        // the name 096 reads
        public DataContainer DataContainer => DataContainerPosition;
    }
}
