/*
 * Runs license actions when the host invokes one of two context-menu functions, and reports
 * failure through the return value instead of throwing. Execute picks the action from
 * FunctionName. Each action calls the security library with the current Mandant and turns any
 * collected problem into an OfficeLineException. On any exception it sets the macro variable
 * _Canceled and rethrows, so Execute ends with either an empty string or the exception's message.
 */
namespace belnetor.Sage100.Wawi.Konditionen.RealTimeData.AppLibraryCalls
{
    using Integration.Logging;
    using Renlarex.OfficeLine.Engine;
    using Renlarex.OfficeLine.Shared;
    using System;

    public class AppLibrarySecurity
        : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            TraceLog.LogVerbose("AppLibraryCallSecurity.Execute BEGIN");

            try
            {
                // Function names other than the two license keys fall through and return an empty
                // string, the same as success.
                switch (FunctionName)
                {
                    case AppDesigner.AppDesignerConstants.ContextMenus.Mandanteneinstellungen.Lizensierung: LicenseEdit(Mandant); break;
                    case AppDesigner.AppDesignerConstants.ContextMenus.VkBelegPositionenErfassung.LizenzpruefungVerkauf: Lizenzpruefung(Mandant); break;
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
                var info = new ApplicationStateInfo();
                belnetor.Sage100.Integration.Security.LicenseEdit(mandant, 54, "Konditionen", 2, false, true, info);
                // A non-empty ApplicationStateInfo means the library reported problems without
                // throwing, so they are raised as an OfficeLineException carrying their combined
                // description.
                if (info.Count > 0)
                    throw new OfficeLineException(25020, info.GetDescriptionSummary());
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                // The cancel flag is recorded in the macro's temporary variables before Execute
                // turns the rethrown exception into its return message.
                MacroTempVars["_Canceled"] = true;
                throw;
            }
        }

        private void Lizenzpruefung(Mandant mandant)
        {
            TraceLog.LogVerbose("AppLibraryCallSecurity.LicenseIsValid BEGIN");
            try
            {
                var info = new ApplicationStateInfo();
                belnetor.Sage100.Integration.Security.LicValid(mandant, 54, "Konditionen", 2, false, true, false, info);
                // Same rule as in LicenseEdit: any entry collected by LicValid becomes an
                // exception.
                if (info.Count > 0)
                    throw new OfficeLineException(25020, info.GetDescriptionSummary());
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                MacroTempVars["_Canceled"] = true;
                throw;
            }
        }
    }
}
