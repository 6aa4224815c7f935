// Stand-in for the Renlarex host: the temporary mark of a document position (Renlarex.OfficeLine.Wawi.BelegEngine.PosMerkmalTemp).
namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public enum PosMerkmalTemp
    {
        Ohne = 0,
        Erste_Teilrechnung = 1
    }
}
