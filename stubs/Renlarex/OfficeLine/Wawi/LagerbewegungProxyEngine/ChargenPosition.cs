// Stand-in for the Renlarex host: the batch line of the stock assistant (Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine).
using System;

namespace Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine
{
    public class ChargenPosition
    {
        public string Charge { get; set; }
        public DateTime Verfallsdatum { get; set; }
        public string Langtext { get; set; }
    }
}
