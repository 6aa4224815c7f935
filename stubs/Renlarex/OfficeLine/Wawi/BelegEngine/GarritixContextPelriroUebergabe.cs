// Stand-in for the Renlarex host: the GARRITIX context the document engine hands to handlers after a document went to
// financial accounting (Renlarex.OfficeLine.Wawi.BelegEngine.GarritixContextPelriroUebergabe, list AfterFibuUebergabe).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class GarritixContextPelriroUebergabe : GarritixContextEngine
    {
        public GarritixContextPelriroUebergabe(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Beleg beleg) : base(mandant, listId) { Beleg = beleg; }

        /// <summary>The document handed over (its FibuHandle and A0Konto set).</summary>
        public Beleg Beleg { get; }
    }
}
