// Stand-in for the Renlarex host: a resource (worker HR or work place AP) the shift calendar is read for
// (Renlarex.OfficeLine.Pps.Kalender.SchichtRessource).
using System;

namespace Renlarex.OfficeLine.Pps.Kalender
{
    public class SchichtRessource
    {
        public string RessourceNummer { get; set; } = string.Empty;
        public string RessourceTyp { get; set; } = string.Empty;
    }
}
