/*
 * Handles app library calls for licensing. Execute picks an action by FunctionName and runs it for
 * the current Mandant. Each action passes an ApplicationStateInfo to the integration security
 * layer, which collects problems in it. A non-empty result is joined into one message, logged and
 * thrown, but each action catches and logs its own exception. So Execute returns an empty string
 * unless something outside those inner try blocks throws.
 */
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.AppLibraryCalls
{
    public class AppLibraryCallSecurity : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            TraceLog.LogVerbose("AppLibraryCallSecurity.Execute BEGIN");
            try
            {
                // Names other than the two cases fall through and return an empty string without
                // running any action.
                switch (FunctionName)
                {
                    case "SecurityLicenseEdit": LicenseEdit(Mandant); break;
                    case "SecurityLicenseIsValid": LicenseIsValid(Mandant); break;
                }
                return string.Empty;
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        private void LicenseEdit(Mandant mandant)
        {
            TraceLog.LogVerbose("AppLibraryCallSecurity.LicenseEdit BEGIN");
            try
            {
                var result = new ApplicationStateInfo();

                Integration.Security.LicenseEdit(
                    mandant,
                    42,
                    "Erweiterte Kunden- und Lieferanten-Pflege",
                    3,
                    false,
                    false,
                    result);

                if (result.Count > 0)
                {
                    string message = string.Empty;
                    // Each Description is appended with a trailing newline, so entries A and B
                    // give "A\nB\n".
                    result.ForEach(p => message = message + p.Description + "\n");
                    TraceLog.LogError(message);
                    throw new Exception(message);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
        }

        private void LicenseIsValid(Mandant mandant)
        {
            TraceLog.LogVerbose("AppLibraryCallSecurity.LicenseIsValid BEGIN");
            try
            {
                var result = new ApplicationStateInfo();
                Integration.Security.LicValid(
                    mandant, 42,
                    "Erweiterte Kunden- und Lieferanten-Pflege",
                    3,
                    false,
                    false,
                    false,
                    result);

                if (result.Count > 0)
                {
                    // The flag is set before the throw, so it stays set even though the catch
                    // below swallows the exception.
                    MacroTempVars["_Canceled"] = true;

                    string message = string.Empty;
                    result.ForEach(p => message = message + p.Description + "\n");
                    TraceLog.LogError(message);
                    throw new Exception(message);
                }
            }
            catch (Exception ex)
            {
                // Exceptions end here after logging, including the one thrown above. Callers see
                // no failure apart from the log and, for the validity check, the _Canceled flag.
                TraceLog.LogException(ex);
            }
        }
    }
}
