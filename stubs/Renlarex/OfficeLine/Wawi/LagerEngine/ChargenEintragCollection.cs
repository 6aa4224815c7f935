// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection: the batches of a
// stock position, in the order added (an optional key as in the host's keyed collection).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class ChargenEintragCollection : List<ChargenEintrag>
    {
        public void Add(ChargenEintrag item, string key) => Add(item);
    }
}
