// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Wawi.Tools.Erfassungsart: sales or purchasing side of a
// document (ELBELOR…Belege).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum Erfassungsart
    {
        Verkauf = 0,
        Einkauf = 1
    }
}
