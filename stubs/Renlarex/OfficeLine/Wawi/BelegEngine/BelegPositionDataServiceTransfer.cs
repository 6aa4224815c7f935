// Stand-in for the Renlarex host: the values a document position hands to the entry screen
// (Renlarex.OfficeLine.Wawi.BelegEngine.BelegPositionDataServiceTransfer), here the frame-contract results.
namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegPositionDataServiceTransfer
    {
        public bool RahmenvertragMoeglich { get; set; }
        public string RahmenvertragFehler { get; set; } = string.Empty;
        public bool ZeigeRAVAuswahl { get; set; }
    }
}
