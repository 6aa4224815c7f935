// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Wawi.BelegEngine.BelegPositionErfassungsart: the kind of a document position
// under the numbers of Tools.Erfassungsart (019 compares BelegPosition.Erfassungsart with it; 019's SqlPaletten writes
// BelPosStId for 4000 and uses the EK tables for 4100).
namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public enum BelegPositionErfassungsart
    {
        Standard = 4000,
        Lager = Standard,
        Einkauf = 4100,
        EingangRechnungseingang = Einkauf,
    }
}
