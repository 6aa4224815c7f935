// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Wawi.Tools.NachweispflichtigkeitEnum: the serial-number flags
// of ELBELORArtikel.Nachweispflicht.
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum NachweispflichtigkeitEnum
    {
        KeinNachweis = 0,
        DerNachweisMussErfasstWerden = 2
    }
}
