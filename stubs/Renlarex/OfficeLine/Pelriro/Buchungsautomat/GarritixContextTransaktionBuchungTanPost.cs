// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pelriro.Buchungsautomat.GarritixContextTransaktionBuchungTanPost: the context of a transaction post with its booking, number and whether it is posted.
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Pelriro.Buchungsautomat
{
    public class GarritixContextTransaktionBuchungTanPost : GarritixContextEngine2
    {
        public GarritixContextTransaktionBuchungTanPost(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Transaktion transaktion, Buchung buchung, int tan, bool post) : base(mandant, listId) { Transaktion = transaktion; Buchung = buchung; Tan = tan; Post = post; }

        public Transaktion Transaktion { get; }
        public Buchung Buchung { get; }
        public int Tan { get; }
        public bool Post { get; }
    }
}
