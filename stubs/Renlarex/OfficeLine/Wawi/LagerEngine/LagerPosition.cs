// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition: a quantity on one storage bin
// (PlatzHandle = ELBELORLagerplaetze.PlatzID) with its batches and serial numbers.
namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class LagerPosition
    {
        public int PlatzHandle { get; set; }
        public string Kurzbezeichnung { get; set; } = string.Empty;
        public decimal Menge { get; set; }
        public decimal MengeBasis { get; set; }
        public string Text { get; set; } = string.Empty;
        public ChargenEintragCollection ChargenCollection { get; set; } = new ChargenEintragCollection();
        public SeriennummernEintragCollection SeriennummernEintraege { get; set; } = new SeriennummernEintragCollection();
    }
}
