// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection: the bins of a
// booking or feedback (an optional key as in the host's keyed collection).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class LagerPositionCollection : List<LagerPosition>
    {
        public void Add(LagerPosition item, string key) => Add(item);

        /// <summary>Removes every line the predicate matches.</summary>
        public void Remove(System.Predicate<LagerPosition> match) => RemoveAll(match);
    }
}
