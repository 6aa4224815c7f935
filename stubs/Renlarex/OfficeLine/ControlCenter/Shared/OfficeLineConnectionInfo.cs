// Stand-in for the Renlarex host: the Office Line connection of a RealTimeData call
// (Renlarex.OfficeLine.ControlCenter.Shared.OfficeLineConnectionInfo): the company the call runs on.
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Common;

namespace Renlarex.OfficeLine.ControlCenter.Shared
{
    public class OfficeLineConnectionInfo
    {
        public Mandant Mandant { get; private set; }

        /// <summary>The connection of the call's context (the company the host opened for it).</summary>
        public static OfficeLineConnectionInfo GetConnectionInfo(ApplicationContext context)
            => new OfficeLineConnectionInfo { Mandant = context?.Mandant };
    }
}
