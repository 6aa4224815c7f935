// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.IVBelegePositionenChargenItem: a counted batch of a count-list line (row of KHKIVBelegePositionenChargen).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class IVBelegePositionenChargenItem : EntityItem
    {
        public short Mandant { get; set; }
        public int ZaehllisteID { get; set; }
        public int Position { get; set; }
        public string Charge { get; set; }
        public int BestandsID { get; set; }
        public int IVBestandsID { get; set; }
        public decimal? Gezaehlt { get; set; }
        public decimal GezaehltValue => Gezaehlt.GetValueOrDefault();
    }
}
