/*
 * Runs one of two licence calls for the current Mandant, chosen by FunctionName, and reports the
 * outcome to the caller as a string. Both handlers pass a fixed set of arguments to the platform
 * Security API and collect its messages in an ApplicationStateInfo. When that collection holds any
 * entry, the handler joins the descriptions into one newline-separated text, logs it as an error
 * and raises it. The validity check also sets the macro variable _Canceled to true.
 */
using System;
using belnetor.Sage100.Integration;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Steuerfaelle.RealTimeData
{
    public class AppLibrarySecurity : AppLibraryExecuteBase
    {
        /// <summary>
        /// Returns an empty string on success and the exception message otherwise, so the caller
        /// gets errors as text and not as a thrown exception.
        /// </summary>
        protected override string Execute()
        {
            TraceLog.LogVerbose("AppLibraryCallSecurity.Execute BEGIN");

            try
            {
                // Only the two names below are handled; any other FunctionName does nothing and
                // yields an empty string.
                switch (this.FunctionName)
                {
                    case "SecurityLicenseEdit":
                        LicenseEdit(this.Mandant);
                        break;
                    case "SecurityLicenseIsValid":
                        LicenseIsValid(this.Mandant);
                        break;
                }
                return string.Empty;
            }
            catch (Exception e)
            {
                return e.Message;
            }
        }

        private void LicenseEdit(Mandant mandant)
        {
            TraceLog.LogVerbose("AppLibraryCallSecurity.SecurityLicenseEdit BEGIN");

            try
            {
                ApplicationStateInfo lInfos = new ApplicationStateInfo();

                // Messages from the call are collected in lInfos; an empty collection counts as
                // success.
                Security.LicenseEdit(mandant, 94, "erweiterte Steuerfälle", 2, false, false, lInfos);

                if (lInfos.Count > 0)
                {
                    string lMessage = String.Empty;
                    // Appends each description followed by a newline, e.g. entries "A" and "B"
                    // give "A\nB\n".
                    lInfos.ForEach(p =>
                    {
                        lMessage = lMessage + p.Description + "\n";
                    });

                    TraceLog.LogError(lMessage);
                    throw new Exception(lMessage);
                }
            }
            catch (Exception exception)
            {
                TraceLog.LogException(exception);
            }
        }

        private void LicenseIsValid(Mandant mandant)
        {
            TraceLog.LogVerbose("AppLibraryCallSecurity.LicenseIsValid BEGIN");

            try
            {
                ApplicationStateInfo lInfos = new ApplicationStateInfo();

                // Same arguments as in LicenseEdit, plus one more boolean flag.
                Security.LicValid(mandant, 94, "erweiterte Steuerfälle", 2 , false, false, false, lInfos);

                if (lInfos.Count > 0)
                {
                    // Set before the message is built, so it is true whenever lInfos has any
                    // entry.
                    MacroTempVars["_Canceled"] = true;
                    string lMessage = String.Empty;
                    lInfos.ForEach(p =>
                    {
                        lMessage = lMessage + p.Description + "\n";
                    });

                    TraceLog.LogError(lMessage);
                    throw new Exception(lMessage);
                }
            }
            catch (Exception exception)
            {
                TraceLog.LogException(exception);
            }
        }
    }
}
