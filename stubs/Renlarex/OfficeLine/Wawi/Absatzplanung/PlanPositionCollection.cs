// Stand-in for the Renlarex host: the positions of a sales plan (Renlarex.OfficeLine.Wawi.Absatzplanung.PlanPositionCollection).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.Absatzplanung
{
    public class PlanPositionCollection : List<PlanPosition>
    {
    }
}
