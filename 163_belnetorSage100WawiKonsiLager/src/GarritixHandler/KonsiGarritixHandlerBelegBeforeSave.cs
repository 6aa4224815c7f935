// Own engine of the Konsilager module (named by KonsiBuildFactory and 072, absent from the first commit):
// before the positions are saved again, the document's earlier Konsi bookings are removed.
using belnetor.Sage100.Integration.Lager;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;

namespace belnetor.Sage100.Wawi.KonsiLager.GarritixHandler
{
    public class KonsiGarritixHandlerBelegBeforeSave : KonsiGarritixHandlerBase
    {
        protected override void Preparing() => PreparingDeleteBelegKonsiLagerbuchungen();

        protected override void Executing() => ExecutingDeleteBelegKonsiLagerbuchungen();

        protected override void PreparePosRefPaletten(BelegPosition position, BelegStueckliste stueck, LagerPosition lagerPosition, LagerplatzBuchungContainer buchung)
        {
        }
    }
}
