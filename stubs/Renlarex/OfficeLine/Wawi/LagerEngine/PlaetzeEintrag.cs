// Stand-in for the Renlarex host: one bin proposed for a quantity (Renlarex.OfficeLine.Wawi.LagerEngine.PlaetzeEintrag).
using System;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class PlaetzeEintrag
    {
        public int PlatzHandle { get; set; }
        public decimal MengeLager { get; set; }
    }
}
