// Stand-in for the Renlarex host: the demand causer of a production order, a row of ELBELORPpsFaBelegeBedarfVerursacher
// (Renlarex.OfficeLine.Data.Entities.Main.PpsFaBelegeBedarfVerursacherItem).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class PpsFaBelegeBedarfVerursacherItem : EntityItem
    {
        public short Mandant { get; set; }
        public int BelID { get; set; }
        public int? RueckmeldungID { get; set; }
        public int? BatchID { get; set; }
        public short? Verursachertyp { get; set; }
        public int? VerursacherID { get; set; }
        public int? VerursacherSubID { get; set; }
        public int? ReferenzID { get; set; }
        public decimal? MengeBasis { get; set; }
        public decimal MengeBasisValue => MengeBasis ?? 0;
        public decimal? MengeLager { get; set; }
        public decimal MengeLagerValue => MengeLager ?? 0;
    }
}
