// Stand-in for the Renlarex host: an address, a row of ELBELORAdressen (Renlarex.OfficeLine.Data.Entities.Main.AdressenItem).
using Renlarex.OfficeLine.Data.Entities;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class AdressenItem : EntityItem
    {
        public int Adresse { get; set; }
        public short Mandant { get; set; }
        public string Name1 { get; set; }
        public string Sprache { get; set; }
    }
}
