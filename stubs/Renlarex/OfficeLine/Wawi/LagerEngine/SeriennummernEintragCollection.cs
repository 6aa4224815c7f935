// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection: the serial
// numbers of a stock position.
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class SeriennummernEintragCollection : List<SeriennummernEintrag>
    {
        public void Add(SeriennummernEintrag item, string key) => Add(item);

        /// <summary>The entry of the serial number; null when it is not held.</summary>
        public SeriennummernEintrag GetSerienNr(string seriennummer) => Find(s => string.Equals(s.Seriennummer, seriennummer, System.StringComparison.OrdinalIgnoreCase));
    }
}
