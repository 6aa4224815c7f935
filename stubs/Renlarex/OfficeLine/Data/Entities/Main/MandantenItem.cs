// Stand-in for the Renlarex host: a company setting, a row of ELBELORMandanten (Renlarex.OfficeLine.Data.Entities.Main.MandantenItem).
using Renlarex.OfficeLine.Data.Entities;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class MandantenItem : EntityItem
    {
        public short Mandant { get; set; }
        public int Eigenschaft { get; set; }
        public short Jahr { get; set; }
        public string PartnerId { get; set; }
        public string Bezeichnung { get; set; }
        public string Wert { get; set; }
        public string WertValue => Wert ?? string.Empty;
        public byte[] Timestamp { get; set; }
    }
}
