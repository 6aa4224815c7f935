// Stand-in for the Renlarex host: the parts-list lines of a document position (Renlarex.OfficeLine.Wawi.BelegEngine.BelegStuecklisteCollection).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public class BelegStuecklisteCollection : List<BelegStueckliste>
    {
        public BelegStueckliste ItemByIndex(int index) => this[index];
    }
}
