// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pelriro.Buchungsautomat.GarritixContextBuchungTan: the context of a booking with its transaction number (after save, confirm).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Pelriro.Buchungsautomat
{
    public class GarritixContextBuchungTan : GarritixContextEngine2
    {
        public GarritixContextBuchungTan(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Buchung buchung, int tan) : base(mandant, listId) { Buchung = buchung; Tan = tan; }

        public Buchung Buchung { get; }
        public int Tan { get; }
    }
}
