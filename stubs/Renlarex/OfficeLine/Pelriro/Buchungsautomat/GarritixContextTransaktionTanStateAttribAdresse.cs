// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pelriro.Buchungsautomat.GarritixContextTransaktionTanStateAttribAdresse: the context of a transaction delete with its number.
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Pelriro.Buchungsautomat
{
    public class GarritixContextTransaktionTanStateAttribAdresse : GarritixContextEngine2
    {
        public GarritixContextTransaktionTanStateAttribAdresse(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, Transaktion transaktion, int tan) : base(mandant, listId) { Transaktion = transaktion; Tan = tan; }

        public Transaktion Transaktion { get; }
        public int Tan { get; }
    }
}
