// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pelriro.Buchungsautomat.GarritixContextBuchungErrors: the context before a booking is saved, with the list its checks report to.
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Pelriro.Buchungsautomat
{
    public class GarritixContextBuchungErrors : GarritixContextEngine2
    {
        public GarritixContextBuchungErrors(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Buchung buchung, ApplicationStateInfo errors) : base(mandant, listId) { Buchung = buchung; Errors = errors; }

        public Buchung Buchung { get; }
        public ApplicationStateInfo Errors { get; }
    }
}
