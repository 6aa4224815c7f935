// Stand-in for the Renlarex host: the GARRITIX context of the data service (proxy) when a field of an article position
// changes (Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegPositionProxyChangeArtikelposition).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace Renlarex.OfficeLine.Wawi.BelegProxyEngine
{
    public class GarritixContextBelegPositionProxyChangeArtikelposition : GarritixContextEngine
    {
        public GarritixContextBelegPositionProxyChangeArtikelposition(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, BelegPosition position, Positionsaenderung aenderung) : base(mandant, listId)
        {
            Position = position;
            Aenderung = aenderung;
        }

        public BelegPosition Position { get; }
        public Beleg Beleg => Position?.Parent;
        /// <summary>What changed on the position.</summary>
        public Positionsaenderung Aenderung { get; }
    }
}
