// Stand-in for the Renlarex host: the unit a quantity is given in (Renlarex.OfficeLine.Shared.MengenArt), values as the
// quantity kind of a position (0 base, 1 sales/trade, 2 packaging unit).
namespace Renlarex.OfficeLine.Shared
{
    public enum MengenArt : short
    {
        Basismenge = 0,
        Handelsmenge = 1,
        Verpackungsmenge = 2
    }
}
