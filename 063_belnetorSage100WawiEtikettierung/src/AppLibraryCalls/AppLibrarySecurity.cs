/*
 * Dispatches an app library call by its function name to either a licence edit or a licence check,
 * for module 3 ("Etikettierung") or module 57 ("Pelriro Etikettierung"). Both helpers pass a fresh
 * ApplicationStateInfo to the Security call and treat any entry in it as a failure. They join the
 * entry descriptions, log them and throw, but their own catch blocks log that exception and
 * swallow it. Execute therefore returns an empty string on these paths, and only LicenseIsValid
 * leaves a visible trace, by setting the _Canceled macro variable.
 */
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.AppLibraryCalls
{
    /// <summary>
    /// App library entry point that checks or edits the labelling licence, either the standard one
    /// or the Pelriro one.
    /// </summary>
    public class AppLibrarySecurity : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            TraceLog.LogVerbose("AppLibrarySecurity.Execute BEGIN");

            try
            {
                
                // A function name that matches none of the four cases does nothing, and the call
                // still returns an empty string.
                switch (FunctionName)
                {
                    case "SecurityLicenseEdit":
                        LicenseEdit(Mandant, false);
                        break;
                    case "SecurityLicenseIsValid":
                        LicenseIsValid(Mandant, false);
                        break;
                    case "SecurityLicenseEditPelriro":
                        LicenseEdit(Mandant, true);
                        break;
                    case "SecurityLicenseIsValidPelriro":
                        LicenseIsValid(Mandant, true);
                        break;

                }

                return string.Empty;
            }
            catch (Exception ex)
            {
                // Only exceptions that escape the helpers reach this catch, and their message
                // becomes the return value instead of the empty string.
                return ex.Message;
            }
        }

        /// <summary>
        /// Opens the licence edit for module 3, or module 57 when istPelriro is true.
        /// </summary>
        private void LicenseEdit(Mandant mandant, bool istPelriro)
        {
            TraceLog.LogVerbose("AppLibrarySecurity.SecurityLicenseEdit BEGIN");

            try
            {

                ApplicationStateInfo asi = new ApplicationStateInfo(); 
                if (istPelriro == false)
                    Security.LicenseEdit(mandant, 3, "Etikettierung", 2, true, false, asi);
                else
                    Security.LicenseEdit(mandant, 57, "Pelriro Etikettierung", 2, true, false, asi);

                if (asi.Count > 0)
                {
                    string strMessage = string.Empty;
                    // Each state entry becomes one line, so entries "A" and "B" yield "A\nB\n",
                    // with a trailing newline.
                    asi.ForEach(p => strMessage = strMessage + p.Description + "\n");
                    TraceLog.LogError(strMessage);
                    // This throw lands in the catch just below, which only logs it, so the caller
                    // sees no failure from a licence edit.
                    throw new Exception(strMessage);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
        }

        /// <summary>
        /// Checks the licence for module 3, or module 57 when istPelriro is true.
        /// </summary>
        private void LicenseIsValid(Mandant mandant, bool istPelriro)
        {
            TraceLog.LogVerbose("AppLibrarySecurity.LicenseIsValid BEGIN");

            try
            {
                ApplicationStateInfo asi = new ApplicationStateInfo(); 
                if (istPelriro == false)
                    Security.LicValid(mandant, 3, "Etikettierung", 2, true, false, false, asi);
                else
                    Security.LicValid(mandant, 57, "Pelriro Etikettierung", 2, true, false, false, asi);
                if (asi.Count > 0)
                {
                    // The flag is set before throwing because the local catch swallows the
                    // exception, which leaves this flag as the only outcome the calling macro can
                    // read.
                    MacroTempVars["_Canceled"] = true;
                    string strMessage = string.Empty;
                    asi.ForEach(p => strMessage = strMessage + p.Description + "\n");
                    TraceLog.LogError(strMessage);
                    throw new Exception(strMessage);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
        }
    }
}
