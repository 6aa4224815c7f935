// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.LagerplatzbestaendeSerienNrItem: a serial
// number in a stock row (ELBELORLagerplatzbestaendeSerienNr).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class LagerplatzbestaendeSerienNrItem
    {
        public int BestandsID { get; set; }
        public string Seriennummer { get; set; }
    }
}
