// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Wawi.Tools.ChargenpflichtigkeitEnum: the batch flags of
// ELBELORArtikel.Chargenpflicht.
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum ChargenpflichtigkeitEnum
    {
        KeineCharge = 0,
        DieChargengruppeMussErfasstWerden = 2
    }
}
