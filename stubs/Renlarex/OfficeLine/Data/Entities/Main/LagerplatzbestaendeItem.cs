// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.LagerplatzbestaendeItem: one stock row
// (ELBELORLagerplatzbestaende) with its batches and serial numbers.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class LagerplatzbestaendeItem
    {
        public short Mandant { get; set; }
        public int BestandsID { get; set; }
        public int PlatzID { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public decimal Bestand { get; set; }
        public List<LagerplatzbestaendeChargenItem> RelatedLagerplatzbestaendeChargen { get; } = new List<LagerplatzbestaendeChargenItem>();
        public List<LagerplatzbestaendeSerienNrItem> RelatedLagerplatzbestaendeSerienNr { get; } = new List<LagerplatzbestaendeSerienNrItem>();
    }
}
