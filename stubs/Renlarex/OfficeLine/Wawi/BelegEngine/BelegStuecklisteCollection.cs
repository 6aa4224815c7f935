// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.BelegEngine.BelegStuecklisteCollection.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegStuecklisteCollection : List<BelegStueckliste>
    {
    }
}
