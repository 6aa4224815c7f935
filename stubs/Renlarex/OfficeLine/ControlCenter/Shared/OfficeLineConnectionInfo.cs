// Stand-in for the Renlarex host type Renlarex.OfficeLine.ControlCenter.Shared.OfficeLineConnectionInfo: the company and
// user of the connection a RealTimeData call runs on, read from its context.
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.ControlCenter.Shared
{
    public class OfficeLineConnectionInfo
    {
        public Mandant Mandant { get; private set; }
        public string CurrentUser { get; private set; }

        public static OfficeLineConnectionInfo GetConnectionInfo(Renlarex.Core.ServerEnvironment.ApplicationContext context)
        {
            var rtd = context as Renlarex.Shared.RealTimeData.Common.RealTimeDataContext;
            return new OfficeLineConnectionInfo { Mandant = context?.Mandant, CurrentUser = rtd?.CurrentUser ?? context?.Mandant?.Benutzer?.Name };
        }
    }
}
