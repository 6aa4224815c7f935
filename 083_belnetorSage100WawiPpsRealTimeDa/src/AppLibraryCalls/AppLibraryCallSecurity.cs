/*
 * Runs license checks for an app-library call. Execute picks a license action by FunctionName.
 * Each action calls the Security API for the current Mandant and passes an ApplicationStateInfo
 * that collects reported problems. Any collected descriptions are joined, logged as an error and
 * thrown. The catch in the same method then logs the exception.
 */
namespace belnetor.Sage100.Wawi.Pps.RealTimeData.AppLibraryCalls
{
    using belnetor.Sage100.Integration;
    using belnetor.Sage100.Integration.Logging;
    using Renlarex.OfficeLine.Engine;
    using Renlarex.OfficeLine.Shared;
    using System;

    public class AppLibraryCallSecurity : AppLibraryExecuteBase
    {
        /// <summary>
        /// The method returns an empty string on success, or when FunctionName matches neither case
        /// and nothing runs. If an exception escapes a helper, its message becomes the return
        /// value.
        /// </summary>
        protected override string Execute()
        {
            TraceLog.LogVerbose("AppLibraryCallSecurity.Execute BEGIN");

            try
            {
                switch (this.FunctionName)
                {
                    case "SecurityLicenseEdit":
                        {
                            this.LicenseEdit(this.Mandant);
                            break;
                        }

                    case "SecurityLicenseIsValid":
                        {
                            this.LicenseIsValid(this.Mandant);
                            break;
                        }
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
                var state = new ApplicationStateInfo();
                Security.LicenseEdit(mandant, (short)48, "Produktion Erweiterungen", (short)5, true, true, state);
                // A non-empty state means the Security call reported problems. Each description is
                // appended with a trailing newline, so entries A and B give "A\nB\n".
                if (state.Count > 0)
                {
                    var message = string.Empty;
                    state.ForEach(p => message += p.Description + "\n");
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
                var state = new ApplicationStateInfo();
                Security.LicValid(mandant, (short)48, "Produktion Erweiterungen", (short)5, true, true, false, state);
                if (state.Count > 0)
                {
                    // The flag is set before the throw so the calling macro can read the failed
                    // check from MacroTempVars. The exception below ends in this method's own
                    // catch and does not reach Execute.
                    MacroTempVars["_Canceled"] = true;
                    var message = string.Empty;
                    state.ForEach(p => message += p.Description + "\n");
                    TraceLog.LogError(message);
                    throw new Exception(message);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
        }
    }
}
