// Stand-in for the Office Line COM type library OLAbfITool90: the entry kind of a document (sales, purchasing), values as
// Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.
namespace OLAbfITool90
{
    public enum AbfErfassungsart
    {
        Verkauf = 4000,
        Einkauf = 4100
    }
}
