// Stand-in for the Renlarex host: what happens to the accessory lines of a position on recalculation/save
// (Renlarex.OfficeLine.Wawi.Tools.ZubehoerAktualisieren).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum ZubehoerAktualisieren : short
    {
        NoZubehoer = 0,
        Ja = 1,
        AllDelete = 2,
        AllDelete4Save = 3
    }
}
