/*
 * Runs one of two license calls for the inherited Mandant, chosen by the inherited FunctionName,
 * through the Security API with the same product arguments. Each call collects problems in an
 * ApplicationStateInfo. A non-empty state is logged and thrown, but the method's own catch logs
 * that exception, so Execute returns an empty string in both cases.
 */
#region Using Directives

using System;

using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;

using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

#endregion

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData
{
    public class AppLibaryCallSecurityLadungstraeger : AppLibraryExecuteBase
    {
        #region Overrides

        protected override string Execute()
        {
            TraceLog.LogVerbose("AppLibaryCall.Execute BEGIN");
            try
            {
                // A name other than the two cases falls through, does nothing and still yields an
                // empty string.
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
                // Only exceptions that escape the helper methods reach here, and their message
                // becomes the return value instead of an empty string.
                return ex.Message;
            }
        }

        #endregion

        #region Private methods

        private void LicenseEdit(Mandant mandant)
        {
            TraceLog.LogVerbose("AppLibraryCallSecurity.SecurityLicenseEdit BEGIN");
            try
            {
                var state = new ApplicationStateInfo();

                Security.LicenseEdit(mandant, 66, "Ladungsträgerkonten", 2, false, true, state);

                // A Count above zero means the Security call recorded at least one message, and
                // GetDescriptionSummary turns them into one text for the log and the exception.
                if (state.Count > 0)
                {
                    var message = state.GetDescriptionSummary();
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

                Security.LicValid(mandant, 66, "Ladungsträgerkonten", 2, false, true, false, state);

                if (state.Count > 0)
                {
                    // The flag is stored in the macro variables before the throw, so it stays set
                    // after the catch below takes the exception.
                    MacroTempVars["_Canceled"] = true;
                    var message = state.GetDescriptionSummary();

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
