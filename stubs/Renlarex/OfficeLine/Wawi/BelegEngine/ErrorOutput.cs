// Stand-in for the Renlarex host: where the document engine reports errors on loading (Renlarex.OfficeLine.Wawi.BelegEngine.ErrorOutput).
namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public enum ErrorOutput { None = 0, Collection = 1, Exception = 2 }
}
