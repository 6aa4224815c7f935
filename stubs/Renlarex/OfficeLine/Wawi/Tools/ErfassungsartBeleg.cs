// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Wawi.Tools.ErfassungsartBeleg: a document's capture by the numbers
// of Erfassungsart (140's load-carrier print casts a document's Erfassungsart into it: delivery note = sales, delivery note
// return = purchase, as its twin PrintPalettenBelegAbf compares 4000/4100).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum ErfassungsartBeleg
    {
        Lieferschein = Erfassungsart.Verkauf,
        Lieferscheinretour = Erfassungsart.Einkauf
    }
}
