// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.MandantenPeriodenItem: a posting period (row of ELBELORMandantenPerioden).
using System;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class MandantenPeriodenItem : EntityItem
    {
        public short Mandant { get; set; }
        public int PeriodeGesamt { get; set; }
        public short Jahr { get; set; }
        public short Periode { get; set; }
        public DateTime? Beginn { get; set; }
        public DateTime? Ende { get; set; }
        public short Gesperrt { get; set; }
    }
}
