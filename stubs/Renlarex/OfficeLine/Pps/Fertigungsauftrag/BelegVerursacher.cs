// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegVerursacher: a demand (e.g. a
// purchase line) that a production order covers, with its quantity and base quantity.
using Renlarex.OfficeLine.Wawi.Tools;

namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public class BelegVerursacher
    {
        public DispositionBedarfsverursacher VerursacherTyp { get; set; }
        public int VerursacherHandle { get; set; }
        public int VerursacherSubHandle { get; set; }
        public int ReferenzHandle { get; set; }
        public int ReferenzSubHandle { get; set; }
        public decimal Menge { get; set; }
        public decimal MengeBasis { get; set; }
    }
}
