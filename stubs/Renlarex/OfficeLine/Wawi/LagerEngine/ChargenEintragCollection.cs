// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection: the batches of a
// stock position, in the order added (an optional key as in the host's keyed collection).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class ChargenEintragCollection : List<ChargenEintrag>
    {
        public void Add(ChargenEintrag item, string key) => Add(item);

        /// <summary>Adds the quantity to the entry of the same batch, or adds the entry when the batch is not held yet.</summary>
        public void Merge(ChargenEintrag item)
        {
            var own = Find(c => string.Equals(c.Charge, item.Charge, System.StringComparison.OrdinalIgnoreCase));
            if (own == null) Add(item);
            else own.Menge += item.Menge;
        }
    }
}
