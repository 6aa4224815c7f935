// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPositionCollection: the positions of a
// production order (Beleg.Positionen).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public class BelegPositionCollection : List<BelegPosition> { }
}
