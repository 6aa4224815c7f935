// Stand-in for the Renlarex host: a stock place line (bin, quantity) of a document position (Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition).
namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class LagerPosition
    {
        public int PlatzHandle { get; set; }
        public decimal Menge { get; set; }
        public decimal MengeBasis { get; set; }
    }
}
