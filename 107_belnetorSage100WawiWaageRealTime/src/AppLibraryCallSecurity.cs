/*
 * Opens the license editor for the scale link when the host calls this library with
 * "SecurityLicenseEdit". Problems collected during the edit become an OfficeLineException. Execute
 * catches that exception and returns its message, and returns an empty string on success.
 */
using belnetor.Sage100.Integration;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.ApplicationFunction;
using System;

namespace belnetor.Sage100.Wawi.Waage.RealTimeData
{
    public class AppLibraryCallSecurity : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                switch (FunctionName)
                {
                    case "SecurityLicenseEdit":
                        LicenseEdit();
                        break;
                }

                return string.Empty;
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        private void LicenseEdit()
        {
            try
            {
                var stateInfo = new ApplicationStateInfo();

                // The state collector is passed in so problems can be gathered without throwing,
                // and it is checked right after the call.
                Security.LicenseEdit(Mandant, 36, "WaageAnbindung", 2, false, true, "Anzahl der Waage", stateInfo);

                // Any collected entry counts as a failure, and the summary of all entries becomes
                // the exception text.
                if (stateInfo.Count > 0)
                    throw new OfficeLineException(25020, stateInfo.GetDescriptionSummary());
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
