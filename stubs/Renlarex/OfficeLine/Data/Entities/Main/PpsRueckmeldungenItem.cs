// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.PpsRueckmeldungenItem: a production feedback
// (row of ELBELORPpsRueckmeldungen) with its batch.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class PpsRueckmeldungenItem : EntityItem
    {
        public short Mandant { get; set; }
        public int RueckmeldungID { get; set; }
        public int BatchID { get; set; }
        public decimal? MengeGut { get; set; }
        public decimal MengeGutValue => MengeGut.GetValueOrDefault();
    }
}
