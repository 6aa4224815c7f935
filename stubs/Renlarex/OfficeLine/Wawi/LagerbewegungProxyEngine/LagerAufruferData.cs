// Stand-in for the Renlarex host: what the caller of the stock assistant hands it (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine):
// the total quantity in the stock unit.
namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class LagerAufruferData
    {
        public decimal MengeGesamtLME { get; set; }
    }
}
