// Stand-in for the Renlarex host: the capture kinds of documents by name (Renlarex.OfficeLine.Wawi.Tools.BelegErfassungsArten),
// as values of Erfassungsart; production orders are numbered 4300 by the stand-in.
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public static class BelegErfassungsArten
    {
        public const Erfassungsart Verkauf = Erfassungsart.Verkauf;
        public const Erfassungsart Einkauf = Erfassungsart.Einkauf;
        public const Erfassungsart Fertigung = (Erfassungsart)4300;
    }
}
