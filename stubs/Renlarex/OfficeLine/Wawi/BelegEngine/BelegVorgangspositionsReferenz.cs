// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.BelegEngine.BelegVorgangspositionsReferenz: the link of a
// document position to the positions it came from (up to five levels) with the quantity taken over.
namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegVorgangspositionsReferenz
    {
        public decimal Menge { get; set; }
        public decimal MengeBasis { get; set; }
        public int ReferenzEbene1 { get; set; }
        public int ReferenzEbene2 { get; set; }
        public int ReferenzEbene3 { get; set; }
        public int ReferenzEbene4 { get; set; }
        public int ReferenzEbene5 { get; set; }
        public int GleichgewichtsStatistikReferenz { get; set; }
    }
}
