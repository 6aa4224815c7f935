// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.AbbuchBestand: which stock row an issue
// takes its quantity from (BestandsHandle 0: the stock row of article and bin).
namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class AbbuchBestand
    {
        public int BestandsHandle { get; set; }
        public decimal Abbuchmenge { get; set; }
    }
}
