// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.EKBelegePositionenChargenItem: a batch of a purchase document line (row of KHKEKBelegePositionenChargen).
using Renlarex.OfficeLine.Data.Entities;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class EKBelegePositionenChargenItem : EntityItem
    {
        public string Charge { get; set; }
    }
}
