// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pelriro.Buchungsautomat.GarritixContextTanTan2: the context of a reversal: the reversed transaction number and the new one.
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;

namespace Renlarex.OfficeLine.Pelriro.Buchungsautomat
{
    public class GarritixContextTanTan2 : GarritixContextEngine2
    {
        public GarritixContextTanTan2(Mandant mandant, GarritixDefinitionManager.GarritixListId listId, int tan, int tan2) : base(mandant, listId) { Tan = tan; Tan2 = tan2; }

        public int Tan { get; }
        public int Tan2 { get; }
    }
}
