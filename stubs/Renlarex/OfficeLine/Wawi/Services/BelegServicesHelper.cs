// Stand-in for the Renlarex host: data service helpers of the document engine (Renlarex.OfficeLine.Wawi.Services.BelegServicesHelper).
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace Renlarex.OfficeLine.Wawi.Services
{
    public static class BelegServicesHelper
    {
        /// <summary>The document's messages followed by <paramref name="errors"/>.</summary>
        public static ApplicationStateInfo AddErrorsToBelegErrorscollection(Beleg beleg, ApplicationStateInfo errors)
        {
            var all = new ApplicationStateInfo();
            beleg.Errors?.CopyTo(all);
            errors?.CopyTo(all);
            return all;
        }
    }
}
