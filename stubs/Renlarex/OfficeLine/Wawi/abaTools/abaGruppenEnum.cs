// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Wawi.abaTools.abaGruppenEnum: the group kinds of grouped
// master data (GruppenTyp); shipping methods themselves are group type 0 (abaVersandarten.GruppenTyp default).
namespace Renlarex.OfficeLine.Wawi.abaTools
{
    public enum abaGruppenEnum
    {
        Versandarten = 0
    }
}
