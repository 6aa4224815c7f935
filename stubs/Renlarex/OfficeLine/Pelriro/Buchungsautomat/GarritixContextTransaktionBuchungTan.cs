// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pelriro.Buchungsautomat.GarritixContextTransaktionBuchungTan: the context of a transaction update with its booking and number.
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Pelriro.Buchungsautomat
{
    public class GarritixContextTransaktionBuchungTan : GarritixContextEngine2
    {
        public GarritixContextTransaktionBuchungTan(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Transaktion transaktion, Buchung buchung, int tan) : base(mandant, listId) { Transaktion = transaktion; Buchung = buchung; Tan = tan; }

        public Transaktion Transaktion { get; }
        public Buchung Buchung { get; }
        public int Tan { get; }
    }
}
