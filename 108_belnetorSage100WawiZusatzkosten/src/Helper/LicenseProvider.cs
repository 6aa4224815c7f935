using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using belnetor.OfficeLine.Wawi.abaTools;


namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper
{
    /// <summary>
    /// Static wrapper that limits the shared Security helper to the three security apps of this
    /// add-on: Preiskalkulation, Belegzuordnung and Chargenkosten.
    /// </summary>
    public static class LicenseProvider
    {
        public static void LicenseEdit(Mandant man, ZkEnum.SecurityApps securityApp, ApplicationStateInfo errors)
        {
            switch (securityApp)
            {
                // Only these three IDs are passed on to Security.LicenseEdit. Any other value
                // throws NotSupportedException, so a new app ID must also be added here.
                case ZkEnum.SecurityApps.SecurityAppZusatzkostenPreiskalkulation:
                case ZkEnum.SecurityApps.SecurityAppZusatzkostenBelegzuordnung:
                case ZkEnum.SecurityApps.SecurityAppChargenkosten:
                    Security.LicenseEdit(man, securityApp, errors);
                    break;
                default:
                    //Nicht unterstützte Sicherheits-IDs auslösen
                    throw new NotSupportedException(string.Format("Lizensierung für ID '{0}' wird nicht unterstützt.", securityApp.ToString()));
            }
        }


        /// <summary>
        /// Prüft, ob eine gültige Lizenz für die übergebene SecurityAppID vorliegt.
        /// </summary>
        /// <param name="man">the man</param>
        /// <param name="securityApp">the security app</param>
        /// <param name="silentValidation">if true: keine Fehlermeldung im Clietn</param>
        /// <param name="errors">the errors</param>
        public static bool LicValid(Mandant man, ZkEnum.SecurityApps securityApp, bool silentValidation, ref ApplicationStateInfo errors)
        {
            // Security.LicValid needs an add-in reference. The object it returns there is
            // discarded.
            object unusedAddIn = null;
            bool retVal = Security.LicValid(man, securityApp, ref unusedAddIn, silentValidation, errors);
            return retVal;
        }



        /// <summary>
        /// Prüft, ob eine gültige Lizenz für Zusatzkosten mit Preiskalkulation vorliegt.
        /// </summary>
        /// <param name="man">the man</param>
        /// <param name="silentValidation">if true: keine Fehlermeldung im Clietn</param>
        /// <returns>
        /// true, wenn gültige Lizenz vorliegt, sonst false
        /// </returns>
        public static bool HatLizenzZusatzkostenMitPreiskalkulation(Mandant man, bool silentValidation)
        {
            // Errors are not handed back to the caller. Only the bool result is used, and
            // silentValidation decides whether the client sees a message.
            ApplicationStateInfo unusedErrors = null;
            bool retVal = LicValid(man, ZkEnum.SecurityApps.SecurityAppZusatzkostenPreiskalkulation, silentValidation, ref unusedErrors);
            return retVal;
        }



        /// <summary>
        /// Prüft, ob eine gültige Lizenz für Zusatzkosten mit Belegzuordnung vorliegt.
        /// </summary>
        /// <param name="man">the man</param>
        /// <param name="silentValidation">if true: keine Fehlermeldung im Clietn</param>
        /// <returns>
        /// true, wenn gültige Lizenz vorliegt, sonst false
        /// </returns>
        public static bool HatLizenzZusatzkostenMitBelegzuordnung(Mandant man, bool silentValidation)
        {
            ApplicationStateInfo unusedErrors = null;
            bool retVal = LicValid(man, ZkEnum.SecurityApps.SecurityAppZusatzkostenBelegzuordnung, silentValidation, ref unusedErrors);
            return retVal;
        }

        /// <summary>
        /// Prüft, ob eine gültige Lizenz für Chargenkosten vorliegt.
        /// </summary>
        /// <param name="man">the man</param>
        /// <param name="silentValidation">if true: keine Fehlermeldung im Clietn</param>
        /// <returns>
        /// true, wenn gültige Lizenz vorliegt, sonst false
        /// </returns>
        public static bool HatLizenzChargenkosten(Mandant man, bool silentValidation)
        {
            ApplicationStateInfo unusedErrors = null;
            bool retVal = LicValid(man, ZkEnum.SecurityApps.SecurityAppChargenkosten, silentValidation, ref unusedErrors);
            return retVal;
        }


        /// <summary>
        /// Passes addIn and errors straight through to Security.GetLicense. Unlike LicValid, the
        /// caller gets the add-in object back.
        /// </summary>
        public static abaLicense GetLicense(Mandant man, ZkEnum.SecurityApps lSecurityApp, ref object addIn, bool silentValidation, ref ApplicationStateInfo errors)
        {
            return Security.GetLicense(man, lSecurityApp, ref addIn, silentValidation, errors);
        }

        /// <summary>
        /// Returns the display name of the app from Security, with no check against the three IDs
        /// supported above.
        /// </summary>
        public static string GetSecurityAppName(ZkEnum.SecurityApps lSecurityApp)
        {
            return Security.SecurityAppName(lSecurityApp);
        }

    }
}
