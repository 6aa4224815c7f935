// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.IVBelegeItem: a count list of the inventory (row of KHKIVBelege).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class IVBelegeItem : EntityItem
    {
        public short Jahr { get; set; }
        public short Mandant { get; set; }
        public int ZaehllisteID { get; set; }
        public string Zaehlliste { get; set; }
        public System.DateTime? Zaehldatum { get; set; }
        public System.DateTime? Erfassungsdatum { get; set; }
        public short? IstVerbucht { get; set; }
        public short? Inventurmethode { get; set; }
        public short InventurmethodeValue => Inventurmethode.GetValueOrDefault();
    }
}
