// Stand-in for the Renlarex host: the batch entries of a stock position
// (Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class ChargenEintragCollection : List<ChargenEintrag>
    {
        public void Add(ChargenEintrag item, string key) => Add(item);
    }
}
