// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.BelegEngine.GarritixContextBelegSaveArchiv: the context of the archive save of a document.
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class GarritixContextBelegSaveArchiv : GarritixContextEngine2
    {
        public GarritixContextBelegSaveArchiv(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Beleg beleg) : base(mandant, listId) { BelegSaveArchiv = beleg; }

        /// <summary>The document being archived.</summary>
        public Beleg BelegSaveArchiv { get; }
    }
}
