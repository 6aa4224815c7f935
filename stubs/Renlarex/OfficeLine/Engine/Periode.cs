// Stand-in for the Renlarex host: one accounting period, a row of ELBELORMandantenPerioden (Renlarex.OfficeLine.Engine.Periode).
using System;

namespace Renlarex.OfficeLine.Engine
{
    public class Periode
    {
        public PeriodenWert PeriodenWert { get; set; }
        public DateTime Beginn { get; set; }
        public DateTime Ende { get; set; }
        public bool IsGesperrt { get; set; }
    }
}
