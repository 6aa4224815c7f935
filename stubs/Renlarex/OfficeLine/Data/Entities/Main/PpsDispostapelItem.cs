// Stand-in for the Renlarex host: a production planning stack header, a row of ELBELORPpsDispoStapel
// (Renlarex.OfficeLine.Data.Entities.Main.PpsDispostapelItem).
using System;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class PpsDispostapelItem : EntityItem
    {
        public short Mandant { get; set; }
        public string Stapelkennung { get; set; }
        public int? Dispowoche { get; set; }
        public DateTime? Dispotermin { get; set; }
        public DateTime DispoterminValue => Dispotermin ?? default(DateTime);
        public short? Terminierung { get; set; }
        public bool MindestmengeCheck { get; set; }
        public byte[] Timestamp { get; set; }
    }
}
