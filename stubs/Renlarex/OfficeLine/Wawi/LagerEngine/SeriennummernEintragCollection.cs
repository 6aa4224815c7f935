// Stand-in for the Renlarex host: the serial number entries of a stock position
// (Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class SeriennummernEintragCollection : List<SeriennummernEintrag>
    {
        public void Add(SeriennummernEintrag item, string key) => Add(item);
    }
}
