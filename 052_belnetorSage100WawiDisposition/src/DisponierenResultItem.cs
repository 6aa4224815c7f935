// Own missing class of belnetor.Disposition, named by the build engines of 052 and the macros of 053:
// one saved document (or planning batch) of a planning run.
using System;

namespace belnetor.Disposition
{
    public class DisponierenResultItem
    {
        public string Benutzer { get; set; }
        public DateTime Datum { get; set; }
        public DisponierenResultTyp DispoTyp { get; set; }
        public string HauptId { get; set; }
        public short Mandant { get; set; }
        public int SessionId { get; set; }
    }
}
