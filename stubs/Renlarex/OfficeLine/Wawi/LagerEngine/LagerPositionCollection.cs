// Stand-in for the Renlarex host: the stock place lines of a document position (Renlarex.OfficeLine.Wawi.LagerEngine.LagerPositionCollection).
using System;
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class LagerPositionCollection : List<LagerPosition>
    {
        /// <summary>Removes every line the predicate matches.</summary>
        public void Remove(Predicate<LagerPosition> match) => RemoveAll(match);
    }
}
