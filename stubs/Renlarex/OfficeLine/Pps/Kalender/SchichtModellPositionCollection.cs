// Stand-in for the Renlarex host: the breaks of a shift model (Renlarex.OfficeLine.Pps.Kalender.SchichtModellPositionCollection).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Pps.Kalender
{
    public class SchichtModellPositionCollection : List<SchichtModellPosition>
    {
    }
}
