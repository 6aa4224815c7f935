// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.VKBelegePositionenItem: a sales document line (row of KHKVKBelegePositionen).
using Renlarex.OfficeLine.Data.Entities;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class VKBelegePositionenItem : EntityItem
    {
        public short Mandant { get; set; }
        public int BelID { get; set; }
        public int BelPosID { get; set; }
        public int Position { get; set; }
        public string Artikelnummer { get; set; }
        public string ArtikelnummerValue => Artikelnummer ?? string.Empty;
        public int? AuspraegungID { get; set; }
        public int AuspraegungIDValue => AuspraegungID.GetValueOrDefault();
        public int BelIDValue => BelID;
    }
}
