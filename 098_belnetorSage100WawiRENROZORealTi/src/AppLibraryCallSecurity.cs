/*
 * Dispatches app-library security calls by function name to a license edit for one of five
 * security apps. Execute picks the app from FunctionName, the single-argument LicenseEdit attaches
 * a display name and a client-check flag, and the three-argument LicenseEdit calls
 * Security.LicenseEdit for the current Mandant and turns any reported application state into an
 * exception. Failures are logged and rethrown by each LicenseEdit overload and finally returned by
 * Execute as message text.
 */
using System;

using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;

using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.RealTimeData
{
    public class AppLibraryCallSecurity : AppLibraryExecuteBase
    {
        /// <summary>
        /// Reports the outcome as a string: empty means success or an unrecognized function name,
        /// since a name matching no case falls through without any action; otherwise the text is
        /// the exception message.
        /// </summary>
        protected override string Execute()
        {
            try
            {
                switch (FunctionName)
                {
                    case "SecurityLicenseEditLadungstraeger": LicenseEdit(ConstantsRvb.Lizenzierung.SecurityApps.Ladungstraegerkonten); break;
                    case "SecurityLicenseEditChargenverwaltung": LicenseEdit(ConstantsRvb.Lizenzierung.SecurityApps.Chargenverwaltung); break;
                    case "SecurityLicenseEditSeriennummernverwaltung": LicenseEdit(ConstantsRvb.Lizenzierung.SecurityApps.Seriennummernverwaltung); break;
                    case "SecurityLicenseEditPalettenetikettierung": LicenseEdit(ConstantsRvb.Lizenzierung.SecurityApps.Palettenetikettierung); break;
                    case "SecurityLicenseEditPalettenverwaltung": LicenseEdit(ConstantsRvb.Lizenzierung.SecurityApps.Palettenverwaltung); break;
                }
                return string.Empty;
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        void LicenseEdit(ConstantsRvb.Lizenzierung.SecurityApps securityAppId)
        {
            string appNames = "";
            // Stays true for an enum value that no case lists, which then also keeps the empty
            // name.
            bool securityClientCheck = true;
            try
            {
                switch (securityAppId)
                {
                    case ConstantsRvb.Lizenzierung.SecurityApps.Ladungstraegerkonten:
                        appNames = "Ladungsträgerkonten";
                        securityClientCheck = false;
                        break;
                    case ConstantsRvb.Lizenzierung.SecurityApps.Chargenverwaltung:
                        appNames = "Chargenverwaltung";
                        securityClientCheck = false;
                        break;
                    case ConstantsRvb.Lizenzierung.SecurityApps.Palettenetikettierung:
                        appNames = "Palettenetikettierung";
                        // Palettenetikettierung is the only app passed with the client check
                        // enabled.
                        securityClientCheck = true;
                        break;
                    case ConstantsRvb.Lizenzierung.SecurityApps.Palettenverwaltung:
                        appNames = "Palettenverwaltung";
                        securityClientCheck = false;
                        break;
                    case ConstantsRvb.Lizenzierung.SecurityApps.Seriennummernverwaltung:
                        appNames = "Seriennummernverwaltung";
                        securityClientCheck = false;
                        break;
                }

                LicenseEdit(securityAppId, appNames, securityClientCheck);
            }
            catch (Exception exc)
            {
                TraceLog.LogException(exc); throw;
            }
        }

        /// <summary>
        /// Security.LicenseEdit reports problems through applicationStateInfo rather than by
        /// throwing, so any entry is converted into OfficeLineException 25020 carrying the
        /// summarized descriptions.
        /// </summary>
        void LicenseEdit(ConstantsRvb.Lizenzierung.SecurityApps securityAppId, string appNames, bool securityClientCheck)
        {
            try
            {
                var applicationStateInfo = new ApplicationStateInfo();
                // The enum value is cast to short for the call, and the remaining literal
                // arguments are the same for every app.
                Security.LicenseEdit(Mandant, (short)securityAppId, appNames, (short)2, securityClientCheck, false, "", applicationStateInfo);
                if (applicationStateInfo.Count > 0)
                    throw new OfficeLineException(25020, applicationStateInfo.GetDescriptionSummary());
            }
            catch (Exception exc)
            {
                TraceLog.LogException(exc);
                throw;
            }
        }
    }
}
