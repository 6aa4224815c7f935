// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Wawi.BelegBasic.BelegErfassungsart: the capture kind of a
// document under the names the MDE build engines (015) compare Beleg.Erfassungsart with; values of Tools.Erfassungsart.
namespace Renlarex.OfficeLine.Wawi.BelegBasic
{
    public enum BelegErfassungsart
    {
        // external purchase document (goods receipt), internal outgoing invoice
        extEK = Tools.Erfassungsart.Einkauf,
        intAR = Tools.Erfassungsart.Rechnung,
        Wareneingang = Tools.Erfassungsart.Einkauf
    }
}
