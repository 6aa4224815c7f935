// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Wawi.BelegEngine.EnumBelegErfassungsart: the kind of a document under the
// numbers of Tools.Erfassungsart (019 compares Beleg.Erfassungsart with it to choose the EK tables).
namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public enum EnumBelegErfassungsart
    {
        Ausgang = 4000,
        Eingang = 4100,
        EingangRechnungseingang = Eingang,
    }
}
