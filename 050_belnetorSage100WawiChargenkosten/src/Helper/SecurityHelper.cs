/*
 * Thin wrappers around the integration security calls, fixed to the Export component, for checking
 * or editing the license of an application id.
 */
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Chargenkosten.Helper
{
    public static class SecurityHelper
    {
        /// <summary>
        /// Returns the license check result. Messages are added to errors.
        /// </summary>
        public static bool LicValid(Mandant man, ApplicationStateInfo errors, string securityAppName, SecurityParameter.SecurityApps securityAppId)
        {
            return Integration.Security.LicValid(man, (short)securityAppId, securityAppName, (short)SecurityParameter.SecurityKomponente.Export, false, false, null, true, errors);
        }

        public static void LicEdit(Mandant man, ApplicationStateInfo errors, string securityAppName, SecurityParameter.SecurityApps securityAppId)
        {
            Integration.Security.LicenseEdit(man, (short)securityAppId, securityAppName, (short)SecurityParameter.SecurityKomponente.Export, false, false, null, errors);
        }
    }

}
