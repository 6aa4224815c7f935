// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegVerursacherCollection: the
// demands a production order covers.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public class BelegVerursacherCollection : List<BelegVerursacher>
    {
    }
}
