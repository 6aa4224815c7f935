/*
 * Wraps the platform licence check: it passes the app id and name with the fixed licensing
 * constants to Security.LicValid and collects its messages in an ApplicationStateInfo.
 */
using System.Linq;
using belnetor.Sage100.Integration;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using static belnetor.Sage100.Wawi.VerpackVerordnung.Constants.Lizenzierung;

namespace belnetor.Sage100.Wawi.VerpackVerordnung.Helper;

public static class SecurityHelper
{
    public static void LicValid(Mandant man, string securityAppName, SecurityApps securityAppId)
    {
        ApplicationStateInfo securityValidInfo = new();
        Security.LicValid(man, (short)securityAppId, securityAppName, SecurityRevision, SecurityClientCheck_False, SecuritySupportsLightVersion, SecurityDeviceLicenseName, true, securityValidInfo);

        // Any collected entry counts as failure and raises exception 25020 with the summary of all
        // entries; success returns nothing.
        if (securityValidInfo.Any()) throw new OfficeLineException(25020, securityValidInfo.GetDescriptionSummary());
    }
}
