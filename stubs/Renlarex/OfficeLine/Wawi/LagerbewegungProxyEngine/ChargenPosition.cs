// Stand-in for the Renlarex host: the batch line of the stock assistant (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine).
using System;

namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class ChargenPosition
    {
        public string Charge { get; set; }
        public DateTime Verfallsdatum { get; set; }
        public string Langtext { get; set; }
        // quantity and place of a batch the assistant books (097)
        public decimal Menge { get; set; }
        public int PlatzHandle { get; set; }
        public string Kurzbezeichnung { get; set; }
    }
}
