// Stand-in for the Renlarex host: production enumerations (Renlarex.OfficeLine.Pps.Tool.BasicEnums).
using System;
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Pps.Tool
{
    public class BasicEnums
    {
        public enum Wartezustand
        {
            Produktiv = 0
        }

        public enum KostenArt
        {
            LohnMitarbeiter = 1,
            LohnRuesten = 2,
            LohnBetrieb = 3,
            ArbeitsplatzRuesten = 4,
            ArbeitsplatzBetrieb = 5
        }
    }
}
