// Stand-in for the Renlarex host type Renlarex.OfficeLine.ControlCenter.Shared.OfficeLineConnectionInfo: the application
// context of an Office Line connection (its company is the inherited Mandant), as the report engine and the data
// services pass it; GetConnectionInfo reads the company and user of the connection a RealTimeData call runs on.
namespace Renlarex.OfficeLine.ControlCenter.Shared
{
    public class OfficeLineConnectionInfo : Renlarex.Shared.RealTimeData.Common.ApplicationContext
    {
        public string CurrentUser { get; private set; }

        public static OfficeLineConnectionInfo GetConnectionInfo(Renlarex.Core.ServerEnvironment.ApplicationContext context)
        {
            var rtd = context as Renlarex.Shared.RealTimeData.Common.RealTimeDataContext;
            return new OfficeLineConnectionInfo { Mandant = context?.Mandant, CurrentUser = rtd?.CurrentUser ?? context?.Mandant?.Benutzer?.Name };
        }
    }
}
