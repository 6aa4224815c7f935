// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.GarritixContextBeforeLagerbuchung: the GARRITIX
// context before a stock booking is posted; a handler that sets Cancel stops the booking.
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class GarritixContextBeforeLagerbuchung : GarritixContextEngine
    {
        public GarritixContextBeforeLagerbuchung(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, LagerplatzBuchung lagerplatzBuchung, LagerPosition herkunftslagerplatz) : base(mandant, listId)
        {
            LagerplatzBuchung = lagerplatzBuchung;
            Herkunftslagerplatz = herkunftslagerplatz;
        }

        public LagerplatzBuchung LagerplatzBuchung { get; }
        /// <summary>The bin the goods come from (transfers), else null.</summary>
        public LagerPosition Herkunftslagerplatz { get; }
        public bool Cancel { get; set; }
    }
}
