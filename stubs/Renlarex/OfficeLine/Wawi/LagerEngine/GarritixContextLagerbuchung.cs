// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.GarritixContextLagerbuchung: the GARRITIX
// context the stock engine hands to handlers when a stock booking is posted.
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class GarritixContextLagerbuchung : GarritixContextEngine
    {
        public GarritixContextLagerbuchung(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, LagerplatzBuchung lagerplatzBuchung) : base(mandant, listId)
        {
            LagerplatzBuchung = lagerplatzBuchung;
        }

        public LagerplatzBuchung LagerplatzBuchung { get; }
    }
}
