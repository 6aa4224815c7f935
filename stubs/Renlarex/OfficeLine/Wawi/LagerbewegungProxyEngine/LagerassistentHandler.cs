// Stand-in for the Renlarex host: the stock assistant (Lagerassistent) of a stock booking, with the article it books
// (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine).
namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class LagerassistentHandler
    {
        public ArtikelData ArtikelData { get; set; } = new ArtikelData();
    }
}
