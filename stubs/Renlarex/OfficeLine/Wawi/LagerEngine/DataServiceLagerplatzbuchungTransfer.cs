// Stand-in for the Renlarex host: what the stock booking data service hands to a booking (its batch entries)
// (Renlarex.OfficeLine.Wawi.LagerEngine.DataServiceLagerplatzbuchungTransfer).
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public class DataServiceLagerplatzbuchungTransfer
    {
        public ChargenEintragTransferCollection ChargenEintragTransferCollection { get; set; } = new ChargenEintragTransferCollection();
    }
}
