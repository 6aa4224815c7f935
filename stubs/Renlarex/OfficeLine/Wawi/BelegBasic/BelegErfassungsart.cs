// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Wawi.BelegBasic.BelegErfassungsart: the capture kind of a
// document under the name MdeBuildAbfBelege (015) compares Beleg.Erfassungsart with; values of Tools.Erfassungsart.
namespace Renlarex.OfficeLine.Wawi.BelegBasic
{
    public enum BelegErfassungsart
    {
        Wareneingang = Tools.Erfassungsart.Einkauf
    }
}
