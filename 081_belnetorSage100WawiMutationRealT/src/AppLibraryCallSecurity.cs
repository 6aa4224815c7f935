/*
 * Routes a library call, by its function name, to one of two license routines. Each routine passes
 * the same fixed license arguments to Integration.Security and turns any reported
 * application-state entries into a logged error. Both routines catch their own exceptions, so
 * failures show up in the trace log, and for the validity check also in the _Canceled macro
 * variable, rather than in the text Execute returns.
 */
using System;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData;

namespace belnetor.Sage100.Wawi.Mutation.RealTimeData
{
    public class AppLibraryCallSecurity : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            TraceLog.LogVerbose("AppLibraryCallSecurity.Execute BEGIN");

            try
            {
                // A function name other than these two cases does nothing and yields an empty
                // string.
                switch (base.FunctionName)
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
                var appStateInfo = new ApplicationStateInfo();
                Integration.Security.LicenseEdit(mandant,
                                (short)96, "Mutationsprotokollierung",
                                (short)2,
                                false, false, appStateInfo);
                // A non-empty ApplicationStateInfo counts as failure, and its descriptions are
                // joined one per line, so entries A and B give "A\nB\n". The throw lands in this
                // method's own catch, which logs it again and does not pass it on to Execute.
                if (appStateInfo.Count > 0)
                {
                    var errorPrompt = "";
                    appStateInfo.ForEach(p => errorPrompt += p.Description + "\n");
                    TraceLog.LogError(errorPrompt);
                    throw new Exception(errorPrompt);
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
                var appStateInfo = new ApplicationStateInfo();
                Integration.Security.LicValid(mandant,
                                (short)96, "Mutationsprotokollierung",
                                (short)2,
                                false, false, false, appStateInfo);
                // Setting _Canceled before throwing lets the calling macro see the failed check.
                // The catch sets it again so that an exception from LicValid itself also cancels.
                if (appStateInfo.Count > 0)
                {
                    MacroTempVars["_Canceled"] = true;

                    var errorPrompt = "";
                    appStateInfo.ForEach(p => errorPrompt += p.Description + "\n");
                    TraceLog.LogError(errorPrompt);
                    throw new Exception(errorPrompt);
                }
            }
            catch (Exception ex)
            {
                MacroTempVars["_Canceled"] = true;
                TraceLog.LogException(ex);
            }
        }
    }
}
