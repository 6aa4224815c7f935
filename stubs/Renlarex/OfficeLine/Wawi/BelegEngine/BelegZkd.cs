// Stand-in for the Renlarex host: a payment term line (due date, amount) of a document (Renlarex.OfficeLine.Wawi.BelegEngine.BelegZkd).
using System;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegZkd
    {
        public DateTime Faelligkeit { get; set; }
        public decimal Betrag { get; set; }
        public decimal Skonto { get; set; }
    }
}
