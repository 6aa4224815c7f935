// Stand-in for the Renlarex host: the demand causer of a planning stack line, a row of
// ELBELORDispoStapelPositionenVerursacher (Renlarex.OfficeLine.Data.Entities.Main.DispostapelPositionenVerursacherItem).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class DispostapelPositionenVerursacherItem : EntityItem
    {
        public short Mandant { get; set; }
        public short Verursachertyp { get; set; }
        public int DispoPosID { get; set; }
        public short DispoPosTyp { get; set; }
        public int VerursacherID { get; set; }
        public int VerursacherSubID { get; set; }
        public int? ReferenzID { get; set; }
        public decimal? MengeBasis { get; set; }
    }
}
