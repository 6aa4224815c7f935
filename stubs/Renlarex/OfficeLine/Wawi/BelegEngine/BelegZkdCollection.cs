// Stand-in for the Renlarex host: the payment term lines of a document (Renlarex.OfficeLine.Wawi.BelegEngine.BelegZkdCollection).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegZkdCollection : List<BelegZkd>
    {
    }
}
