// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection: the serial
// numbers of a stock position.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class SeriennummernEintragCollection : List<SeriennummernEintrag>
    {
        public void Add(SeriennummernEintrag item, string key) => Add(item);
    }
}
