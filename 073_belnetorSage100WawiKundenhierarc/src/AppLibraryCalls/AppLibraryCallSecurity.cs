/*
 * Handles licensing calls: Execute picks an action from FunctionName and runs either a license
 * edit or a license validity check for the current Mandant. Both actions collect license messages
 * in an ApplicationStateInfo, log them and throw. Their own catch blocks then log that exception,
 * so in those cases Execute still returns an empty string.
 */
using System;

using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

using belnetor.Sage100.Integration.Logging;

using belnetor.Sage100.Wawi.Kundenhierarchie.BusinessLogic;

namespace belnetor.Sage100.Wawi.Kundenhierarchie.RealTimeData.AppLibraryCalls
{
    public class AppLibraryCallSecurity : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            TraceLog.LogVerbose("AppLibraryCallSecurity.Execute BEGIN");

            try
            {
                // A FunctionName matching neither case runs nothing and still returns an empty
                // string.
                switch (FunctionName)
                {
                    case "SecurityLicenseEdit":
                        this.LicenseEdit(Mandant);
                        break;

                    case "SecurityLicenseIsValid":
                        this.LicenseIsValid(Mandant);
                        break;
                }
                return string.Empty;
            }
            catch (Exception ex)
            {
                // The error text goes back to the caller as the return value instead of as an
                // exception.
                return ex.Message;
            }
        }
        #region Security

        private void LicenseEdit(Mandant mandant)
        {
            TraceLog.LogVerbose("AppLibraryCallSecurity.LicenseEdit BEGIN");

            try
            {
                var licInfo = new ApplicationStateInfo();
                belnetor.Sage100.Integration.Security.LicenseEdit(mandant, (short)55, "Kundenhierarchie", 1, true, true, licInfo);
                // A non-empty licInfo means the call reported problems. Each Description is
                // followed by a newline, so entries A and B give A, newline, B, newline.
                if (licInfo.Count > 0)
                {
                    string message = string.Empty;
                    licInfo.ForEach(p => { message += p.Description + "\n"; });

                    TraceLog.LogError(message);
                    // The catch below catches this exception and only logs it, so it does not
                    // reach Execute.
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
                var licInfo = new ApplicationStateInfo();
                belnetor.Sage100.Integration.Security.LicValid(mandant, (short)55, "Kundenhierarchie", 1, true, true, false, licInfo);
                if (licInfo.Count > 0)
                {
                    // The flag is set before the throw, so it stays true even though the exception
                    // is only logged below.
                    MacroTempVars["_Canceled"] = true;
                    string message = string.Empty;
                    licInfo.ForEach(p => { message += p.Description + "\n"; });

                    TraceLog.LogError(message);
                    throw new Exception(message);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
        }
        #endregion
    }
}
