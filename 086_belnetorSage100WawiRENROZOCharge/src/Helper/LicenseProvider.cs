using belnetor.OfficeLine.Wawi.abaTools;
using belnetor.Sage100.Integration;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.Helper
{
    /// <summary>
    /// Licence checks of the RENROZO modules: the licence library (abaLicense, through Security.GetLicense) decides;
    /// its messages go to the caller's errors.
    /// </summary>
    public static class LicenseProvider
    {
        private const short Revision = 2;

        public static bool LizenzPruefung(Mandant man, ConstantsRvb.Lizenzierung.SecurityApps securityApp, bool silentValidation, ApplicationStateInfo errors)
        {
            return GetValidLicense(man, securityApp, silentValidation, errors) != null;
        }

        /// <summary>True only for a full (not a demo) licence; <paramref name="aktion"/> names what the user wanted to do.</summary>
        public static bool LizenzPruefungVollversion(Mandant man, ConstantsRvb.Lizenzierung.SecurityApps securityApp, string aktion, ApplicationStateInfo errors)
        {
            var license = GetValidLicense(man, securityApp, true, errors);
            if (license == null || license.bIstVollversion) return license != null;
            errors.AppendError(abaLicense.ErrLizenzpruefung, aktion + ": " + license.sSoftwareName + " ist keine Vollversion.");
            return false;
        }

        private static abaLicense GetValidLicense(Mandant man, ConstantsRvb.Lizenzierung.SecurityApps securityApp, bool silentValidation, ApplicationStateInfo errors)
        {
            object addIn = null;
            var licErrors = new LicErrorCollection();
            var license = Security.GetLicense(man, (short)securityApp, securityApp.ToString(), Revision, false, false, silentValidation, errors);
            return license != null && license.bValidate(ref addIn, silentValidation, ref licErrors) ? license : null;
        }
    }
}
