// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.VKBelegePositionenChargenItem: a batch of a sales document line (row of KHKVKBelegePositionenChargen).
using Renlarex.OfficeLine.Data.Entities;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class VKBelegePositionenChargenItem : EntityItem
    {
        public short Mandant { get; set; }
        public int BelPosID { get; set; }
        public int BelPosStID { get; set; }
        public string Charge { get; set; }
        public decimal Menge { get; set; }
    }
}
