// Stand-in for the Renlarex host: the surcharge lines of a document (Renlarex.OfficeLine.Wawi.BelegEngine.BelegZuschlagCollection).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegZuschlagCollection : List<BelegZuschlag>
    {
    }
}
