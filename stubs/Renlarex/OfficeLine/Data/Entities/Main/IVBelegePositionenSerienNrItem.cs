// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.IVBelegePositionenSerienNrItem: a counted serial number of a count-list line (row of KHKIVBelegePositionenSerienNr).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class IVBelegePositionenSerienNrItem : EntityItem
    {
        public short Mandant { get; set; }
        public int ZaehllisteID { get; set; }
        public int Position { get; set; }
        public string Seriennummer { get; set; }
        public int BestandsID { get; set; }
        public int IVBestandsID { get; set; }
        public decimal? Gezaehlt { get; set; }
        public decimal GezaehltValue => Gezaehlt.GetValueOrDefault();
        public decimal? Lagerbestand { get; set; }
        public decimal LagerbestandValue => Lagerbestand.GetValueOrDefault();
    }
}
