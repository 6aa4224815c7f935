// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.ChargenItem: a batch (row of ELBELORChargen)
// with its user-defined fields (USER_...); every column is in Container.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class ChargenItem : EntityItem
    {
        public short Mandant { get; set; }
        public string Artikel { get; set; }
        public string Charge { get; set; }
    }
}
