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

        /// <summary>After the hand-over to accounting (AfterPelriroUebergabe): the transaction number Tan=<n> of the bag.</summary>
        public static GarritixContextTransaktionTanStateAttribAdresse FromBag(Mandant mandant, ParameterBag bag)
            => new GarritixContextTransaktionTanStateAttribAdresse(mandant, GarritixDefinitionManager.GarritixListId.AfterPelriroUebergabe, new Transaktion(mandant),
                   bag.StringValues.ContainsKey("Tan") ? int.Parse(bag.StringValues["Tan"], System.Globalization.CultureInfo.InvariantCulture) : 0);
    }
}
