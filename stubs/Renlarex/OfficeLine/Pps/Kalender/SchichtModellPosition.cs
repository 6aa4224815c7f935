// Stand-in for the Renlarex host: a break of a shift model, start and end as time texts ("hh:mm")
// (Renlarex.OfficeLine.Pps.Kalender.SchichtModellPosition).
using System;

namespace Renlarex.OfficeLine.Pps.Kalender
{
    public class SchichtModellPosition
    {
        public string PausenStart { get; set; } = string.Empty;
        public string PausenEnde { get; set; } = string.Empty;
    }
}
