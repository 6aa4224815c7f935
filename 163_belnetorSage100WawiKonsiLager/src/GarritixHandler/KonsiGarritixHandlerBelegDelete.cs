// Own engine of the Konsilager module (named by KonsiBuildFactory and 072, absent from the first commit):
// deleting a document/position removes its Konsi bookings.
using belnetor.Sage100.Integration.Lager;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace belnetor.Sage100.Wawi.KonsiLager.GarritixHandler
{
    public class KonsiGarritixHandlerBelegDelete : KonsiGarritixHandlerBase
    {
        protected BelegPosition BelegPositionToDelete { get; }

        public KonsiGarritixHandlerBelegDelete()
        {
        }

        public KonsiGarritixHandlerBelegDelete(BelegPosition positionToDelete) : this()
        {
            BelegPositionToDelete = positionToDelete;
        }

        protected override void Preparing() => PreparingDeleteBelegKonsiLagerbuchungen(BelegPositionToDelete);

        protected override void Executing() => ExecutingDeleteBelegKonsiLagerbuchungen();

        protected override void PreparePosRefPaletten(BelegPosition position, BelegStueckliste stueck, LagerPosition lagerPosition, LagerplatzBuchungContainer buchung)
        {
        }
    }
}
