// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.BelegEngine.BelegZuschlagCollection.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegZuschlagCollection : List<BelegZuschlag>
    {
    }
}
