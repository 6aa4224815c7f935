// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Shared.BelegErfassungsArt: the capture kind of a document
// under the name 019's TrackingEvent compares Beleg.Erfassungsart with; values of Wawi.Tools.Erfassungsart
// (an outgoing order is a sales document).
namespace Renlarex.OfficeLine.Shared
{
    public enum BelegErfassungsArt
    {
        Ausgangsauftrag = Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf
    }
}
