// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.BelegEngine.BelegSteuerCollection: the tax lines of a document.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegSteuerCollection : List<BelegSteuer>
    {
    }
}
