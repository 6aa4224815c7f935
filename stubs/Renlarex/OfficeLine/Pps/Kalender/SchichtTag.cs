// Stand-in for the Renlarex host: a day of a shift plan and its shift model (Renlarex.OfficeLine.Pps.Kalender.SchichtTag).
using System;

namespace Renlarex.OfficeLine.Pps.Kalender
{
    public class SchichtTag
    {
        public SchichtTag(DateTime datum, string schichtmodell)
        {
            Datum = datum;
            Schichtmodell = schichtmodell;
        }

        public DateTime Datum { get; }
        public string Schichtmodell { get; }
    }
}
