// Stand-in for the Renlarex host: the demand causer of a purchase document line, a row of
// ELBELOREKBelegePositionenBedarfVerursacher (Renlarex.OfficeLine.Data.Entities.Main.EKBelegePositionenBedarfVerursacherItem).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class EKBelegePositionenBedarfVerursacherItem : EntityItem
    {
        public short Mandant { get; set; }
        public int BelPosID { get; set; }
        public int VerursacherID { get; set; }
        public int Verursachertyp { get; set; }
            // the originator's base quantity (101)
        public decimal? MengeBasis { get; set; }
        public decimal MengeBasisValue => MengeBasis ?? 0m;
}
}
