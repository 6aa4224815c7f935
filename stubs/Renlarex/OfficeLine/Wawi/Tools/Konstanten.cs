// Stand-in for the Renlarex host: constants of the merchandise management (Renlarex.OfficeLine.Wawi.Tools.Konstanten).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public static class Konstanten
    {
        /// <summary>Capture kinds beyond sales and purchase; the stand-in's document engine captures none of them.</summary>
        public static class Erfassungsart
        {
            public const Renlarex.OfficeLine.Wawi.Tools.Erfassungsart WawiErfassungsartDebitorenreklamation = (Renlarex.OfficeLine.Wawi.Tools.Erfassungsart)4300;
        }
    }
}
