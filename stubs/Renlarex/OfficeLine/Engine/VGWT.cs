// Stand-in for the Renlarex host: the global constants of the merchandise management (Renlarex.OfficeLine.Engine.VGWT),
// here the capture kinds of sales and purchase documents.
using Renlarex.OfficeLine.Wawi.Tools;

namespace Renlarex.OfficeLine.Engine
{
    public static class VGWT
    {
        public const Erfassungsart AM_ERFA_VK = Erfassungsart.Verkauf;
        public const Erfassungsart AM_ERFA_EK = Erfassungsart.Einkauf;
    }
}
