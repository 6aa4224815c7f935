// Stand-in for the Renlarex host: the base of a demand originator, handles, kind and base quantity
// (Renlarex.OfficeLine.Wawi.Basic.BedarfVerursacherBasis).
using System;
using Renlarex.OfficeLine.Wawi.Tools;

namespace Renlarex.OfficeLine.Wawi.Basic
{
    public class BedarfVerursacherBasis
    {
        public int VerursacherHandle { get; set; }
        public int VerursacherSubHandle { get; set; }
        public DispositionBedarfsverursacher VerursacherTyp { get; set; }
        public int ReferenzHandle { get; set; }
        public int ReferenzSubHandle { get; set; }
        public decimal MengeBasis { get; set; }
    }
}
