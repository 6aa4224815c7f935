// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchungCollection: stock bookings
// collected before saving (an optional key as in the host's keyed collection).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class LagerplatzBuchungCollection : List<LagerplatzBuchung>
    {
        public void Add(LagerplatzBuchung item, string key) => Add(item);
    }
}
