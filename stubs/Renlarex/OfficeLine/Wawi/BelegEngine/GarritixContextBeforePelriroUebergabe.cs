// Stand-in for the Renlarex host: the GARRITIX context the document engine hands to handlers (Renlarex.OfficeLine.Wawi.BelegEngine.GarritixContextBeforePelriroUebergabe).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.Core.Data;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class GarritixContextBeforePelriroUebergabe : GarritixContextEngine
    {
        public GarritixContextBeforePelriroUebergabe(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Beleg beleg, Renlarex.OfficeLine.Pelriro.Buchungsautomat.Rechnung rechnung) : base(mandant, listId)
        {
            Beleg = beleg;
            Rechnung = rechnung;
        }

        public Beleg Beleg { get; }
        /// <summary>The invoice as it is about to be handed to financial accounting.</summary>
        public Renlarex.OfficeLine.Pelriro.Buchungsautomat.Rechnung Rechnung { get; }
    }
}
