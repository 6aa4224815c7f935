// Missing own class of 074 (named by the builders and the GARRITIX handler): the licence checks of the MDE apps (the
// licence library decides, through belnetor.Sage100.Integration.Security.GetLicense), and the one-time encryption of the
// capture users' passwords.
using System.Linq;
using belnetor.Mde;
using belnetor.OfficeLine.Wawi.abaTools;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Encryption;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Mde.Helpers
{
    public static class SecurityHelper
    {
        /// <summary>The licence of the app; failures are written into errors.</summary>
        public static bool LicValid(Mandant man, ApplicationStateInfo errors, string securityAppName, SecurityParameter.SecurityApps securityAppId)
            => LicValid(man, errors, securityAppName, securityAppId, string.Empty);

        /// <summary>The licence of the app counted per device (SecurityParameter.SecurityDeviceLicenseName).</summary>
        public static bool LicValidDevice(Mandant man, ApplicationStateInfo errors, string securityAppName, SecurityParameter.SecurityApps securityAppId, string machineId, MdeUser mdeUser)
            => LicValid(man, errors, securityAppName, securityAppId, SecurityParameter.SecurityDeviceLicenseName);

        private static bool LicValid(Mandant man, ApplicationStateInfo errors, string securityAppName, SecurityParameter.SecurityApps securityAppId, string deviceLicenseName)
        {
            object addIn = null;
            var licErrors = new LicErrorCollection();
            var license = Integration.Security.GetLicense(man, (short)securityAppId, securityAppName, SecurityParameter.SecurityAppRevision,
                false, SecurityParameter.SecurityAppSupportsLightVersion, deviceLicenseName, true, errors);
            return license != null && license.bValidate(ref addIn, true, ref licErrors);
        }

        /// <summary>The licence edit of the app (077's licence call): the licence library's edit; failures are written into errors.</summary>
        public static void LicEdit(Mandant man, ApplicationStateInfo errors, string securityAppName, SecurityParameter.SecurityApps securityAppId)
            => Integration.Security.LicenseEdit(man, (short)securityAppId, securityAppName, SecurityParameter.SecurityAppRevision,
                false, SecurityParameter.SecurityAppSupportsLightVersion, errors);

        /// <summary>Once per company: the capture users' plain passwords (Password) are stored encrypted (Passwort).</summary>
        public static void EncryptMdeUser(Mandant man)
        {
            var conn = man.MainDevice.RealConnection();
            var trans = man.MainDevice.RealTransaction();
            if (MdeUserData.PasswortEncryptionDone(conn, trans, man.Id)) return;
#pragma warning disable CS0618
            foreach (var user in MdeUserData.Get(conn, trans, false).Values.Where(u => !string.IsNullOrEmpty(u.Password)))
            {
                user.Passwort = TrippleDESCSP.EncryptText(user.Password);
                MdeUserData.Save(conn, trans, user);
            }
#pragma warning restore CS0618
            MdeUserData.PasswortEncryptionSave(conn, trans, man.Id);
        }
    }
}
