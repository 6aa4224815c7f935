// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pelriro.Buchungsautomat.GarritixContextBuchung: the context of an accounting booking (load, clear).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Pelriro.Buchungsautomat
{
    public class GarritixContextBuchung : GarritixContextEngine2
    {
        public GarritixContextBuchung(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Buchung buchung) : base(mandant, listId) { Buchung = buchung; }

        public Buchung Buchung { get; }
    }
}
