/*
 * Exposes two license functions to macro scripts. Execute reads FunctionName and routes to a
 * license-edit or a license-validity routine, both run against the current Mandant. Each routine
 * hands a fresh ApplicationStateInfo to the Security helper for the belnetor_Verleihung module
 * with license module stanzen, and treats any collected entry as a failure whose joined
 * descriptions are logged. Execute returns an empty string, or the message of an exception that
 * reaches its own catch.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.Security;
using System;
using static belnetor.Sage100.Integration.Security;

namespace belnetor.Sage100.Wawi.Verleihung.RealTimeData
{
    /// <summary>
    /// Implelmentation of the IAppLibraryExecute interface. This interface is used to invoke functions from macro scripts.
    /// </summary>
    public class AppLibraryCallSecurity  : AppLibraryExecuteBase
    {
        /// <summary>
        /// Executes the matching function based on the FunctionName.
        /// </summary>
        protected override string Execute()
        {
            TraceLog.LogVerbose("AppLibraryCallSecurity.Execute BEGIN");

            try
            {
                // Any name other than the two below matches no case, so nothing runs and an empty
                // string is returned.
                switch (FunctionName)
                {
                    case "SecurityLicenseEdit":
                        LicenseEdit(Mandant);
                        break;
                    case "SecurityLicenseIsValid":
                        LicenseIsValid(Mandant);
                        break;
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
            TraceLog.LogVerbose("AppLibraryCallSecurity.SecurityLicenseEdit BEGIN");

            try
            {
                // A new instance per call, so only entries produced by this LicenseEdit call are
                // inspected afterwards.
                ApplicationStateInfo applicationStateInfo = new ApplicationStateInfo();
                
                Security.LicenseEdit(mandant, (short)SecurityModul.belnetor_Verleihung, "Verleihung", (short)LicModul.stanzen, false, true, applicationStateInfo);
                
                // Any entry at all counts as failure; an empty collection means the edit
                // completed.
                if (applicationStateInfo.Count > 0)
                {
                    string msg = string.Empty;
                    // Descriptions are concatenated, each followed by a newline: entries "A" and
                    // "B" give "A\nB\n".
                    applicationStateInfo.ForEach(p => msg = msg + p.Description + "\n");
                    TraceLog.LogError(msg);
                    throw new Exception(msg);
                }
            }
            catch (Exception ex)
            {
                // Exceptions from the Security call, or the one thrown above, end here and are
                // written to the trace log.
                TraceLog.LogException(ex);
            }
        }
        private void LicenseIsValid(Mandant mandant)
        {
            TraceLog.LogVerbose("AppLibraryCallSecurity.LicenseIsValid BEGIN");

            try
            {
                ApplicationStateInfo applicationStateInfo = new ApplicationStateInfo();

                Security.LicValid(mandant, (short)SecurityModul.belnetor_Verleihung, "Verleihung", (short)LicModul.stanzen, false, true, false, applicationStateInfo);

                if (applicationStateInfo.Count > 0)
                {
                    // Sets the cancel flag in the macro's temp variables before the message is
                    // built and thrown, so the flag is set whenever any state entry was collected.
                    MacroTempVars["_Canceled"] = true;
                    string msg = string.Empty;
                    applicationStateInfo.ForEach(p => msg = msg + p.Description + "\n");
                    TraceLog.LogError(msg);
                    throw new Exception(msg);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
        }
    }
}
