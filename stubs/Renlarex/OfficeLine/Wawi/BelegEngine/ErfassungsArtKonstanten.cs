// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.BelegEngine.ErfassungsArtKonstanten: the capture kinds as constants.
using Renlarex.OfficeLine.Wawi.Tools;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public static class ErfassungsArtKonstanten
    {
        public const Erfassungsart Verkauf = Erfassungsart.Verkauf;
        public const Erfassungsart Einkauf = Erfassungsart.Einkauf;
    }
}
