// Stand-in for the Renlarex host: a shift model and its breaks (Renlarex.OfficeLine.Pps.Kalender.SchichtModell).
using System;

namespace Renlarex.OfficeLine.Pps.Kalender
{
    public class SchichtModell
    {
        public SchichtModell(string schichtmodell) { Schichtmodell = schichtmodell; }

        public string Schichtmodell { get; }
        public SchichtModellPositionCollection SchichtmodellPausen { get; } = new SchichtModellPositionCollection();
    }
}
