// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.LagerplatzbestaendeChargenItem: the
// quantity of one batch in a stock row (ELBELORLagerplatzbestaendeChargen).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class LagerplatzbestaendeChargenItem
    {
        public int BestandsID { get; set; }
        public string Charge { get; set; }
        public decimal Menge { get; set; }
    }
}
