// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.BelegEngine.BelegPositionCollection: the positions of a document.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegPositionCollection : List<BelegPosition>
    {
    }
}
