/*
 * Runs license checks for the two cost modules against the current Mandant, chosen by the
 * requested function name. Execute dispatches to one of four private methods. Each builds an
 * ApplicationStateInfo, calls Security.LicenseEdit or Security.LicValid, and treats any collected
 * state entry as a failure. Each method logs and swallows its own exception, so Execute also
 * returns an empty string for those failures. The LicValid variants tell the calling macro about a
 * failed check through MacroTempVars["_Canceled"].
 */
using System;

using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Zusatzkosten.RealTimeData.AppLibaryCalls
{
    public class AppLibaraySecurity : AppLibraryExecuteBase
    {

        /// <summary>
        /// Unknown function names fall through the switch and also return an empty string. Only an
        /// exception that escapes a check method reaches the catch, and its message becomes the
        /// return value.
        /// </summary>
        protected override string Execute()
        {
            TraceLog.LogVerbose("AppLibrarySecurity.Execute BEGIN");

            try
            {
                switch (FunctionName)
                {
                    case "SecurityLicenseEditBelegzuordnung": LicenseEditBelegzuordnung(Mandant); break;
                    case "SecurityLicenseEditPreiskalkulation": LicenseEditPreiskalkulation(Mandant); break;
                    case "SecurityLicenseIsValidPreiskalkulation": LicenseIsValidPreiskalkulation(Mandant); break;
                    case "SecurityLicenseIsValidBelegzuordnung": LicenseIsValidBelegzuordnung(Mandant); break;
                }
                return string.Empty;
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        private void LicenseEditBelegzuordnung(Mandant mandant)
        {
            TraceLog.LogVerbose("AppLibraryCallSecurity.SecurityLicenseEdit BEGIN");

            try
            {
                ApplicationStateInfo appStateInfo = new ApplicationStateInfo();

                // Belegzuordnung uses id 45 here and in LicenseIsValidBelegzuordnung. The
                // Preiskalkulation pair uses 10, with otherwise identical arguments.
                Security.LicenseEdit(mandant, 45, "Zusatzkosten-Belegzuordnung", 5, false, false, appStateInfo);
                // Any entry in the state info counts as a failure, whatever it describes.
                if (appStateInfo.Count > 0)
                {
                    string message = string.Empty;
                    // Joins every Description with a trailing newline, so entries "A" and "B" give
                    // "A\nB\n". The thrown exception is caught just below, so it is logged a
                    // second time and does not reach Execute.
                    appStateInfo.ForEach(p => message = message + p.Description + "\n");
                    TraceLog.LogError(message);
                    throw new Exception(message);

                }
            }
            #region Exceptionhandling

            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
            #endregion
        }

        private void LicenseEditPreiskalkulation(Mandant mandant)
        {
            TraceLog.LogVerbose("AppLibraryCallSecurity.SecurityLicenseEdit BEGIN");

            try
            {
                ApplicationStateInfo appStateInfo = new ApplicationStateInfo();

                Security.LicenseEdit(mandant, 10, "Zusatzkosten-Preiskalkulation", 5, false, false, appStateInfo);
                if (appStateInfo.Count > 0)
                {
                    string message = string.Empty;
                    appStateInfo.ForEach(p => message = message + p.Description + "\n");
                    TraceLog.LogError(message);
                    throw new Exception(message);

                }
            }
            #region Exceptionhandling

            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
            #endregion
        }

        private void LicenseIsValidPreiskalkulation(Mandant mandant)
        {
            TraceLog.LogVerbose("AppLibraryCallSecurity.LicenseIsValid BEGIN");

            try
            {
                ApplicationStateInfo appStateInfo = new ApplicationStateInfo();

                // Same call shape as LicenseEdit, plus one extra boolean argument. The id 10 and
                // the name match LicenseEditPreiskalkulation.
                Security.LicValid(mandant, 10, "Zusatzkosten-Preiskalkulation", 5, false, false, false, appStateInfo);
                if (appStateInfo.Count > 0)
                {
                    // Set before throwing, because the local catch swallows the exception and this
                    // flag is then the only sign of the failed check left for the macro.
                    MacroTempVars["_Canceled"] = true;
                    string message = string.Empty;
                    appStateInfo.ForEach(p => message = message + p.Description + "\n");
                    TraceLog.LogError(message);
                    throw new Exception(message);
                }
            }
            #region Exceptionhandling

            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
            #endregion
        }

        private void LicenseIsValidBelegzuordnung(Mandant mandant)
        {
            TraceLog.LogVerbose("AppLibraryCallSecurity.LicenseIsValid BEGIN");

            try
            {
                ApplicationStateInfo appStateInfo = new ApplicationStateInfo();

                Security.LicValid(mandant, 45, "Zusatzkosten-Belegzuordnung", 5, false, false, false, appStateInfo);
                if (appStateInfo.Count > 0)
                {
                    MacroTempVars["_Canceled"] = true;
                    string message = string.Empty;
                    appStateInfo.ForEach(p => message = message + p.Description + "\n");
                    TraceLog.LogError(message);
                    throw new Exception(message);
                }
            }
            #region Exceptionhandling

            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
            #endregion
        }
    }
}
