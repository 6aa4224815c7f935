// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegCollection: a list of
// production orders (the sub-assembly orders of an order).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public class BelegCollection : List<Beleg>
    {
        /// <summary>Contains(key): an order of the list under the key of its handle (BelegHandle or, not saved yet, BelegHandleIntern).</summary>
        public bool Contains(string key) => Exists(b => b.BelegHandle.ToString() == key || (b.BelegHandleIntern != 0 && b.BelegHandleIntern.ToString() == key));
    }
}
