// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Wawi.Tools.BelegerfassungsArt: the capture of a document by the
// numbers of Erfassungsart (173 compares a position's Erfassungsart with it).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum BelegerfassungsArt
    {
        Verkauf = Erfassungsart.Verkauf,
        Einkauf = Erfassungsart.Einkauf,
        // names of the MDE build engines (015): external purchase document, internal outgoing invoice
        extEK = Erfassungsart.Einkauf,
        intAR = Erfassungsart.Rechnung
    }
}
