/*
 * Handles the SecurityLicenseEdit library call, which starts license editing for the security app
 * whose number arrives in _SecurityId. Any other function name does nothing and returns an empty
 * string.
 */
namespace belnetor.Sage100.Wawi.Mde.RealTimeData
{
    using belnetor.Mde;
    using belnetor.Sage100.Integration.Logging;
    using belnetor.Sage100.Wawi.Mde.Helpers;
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Engine;
    using Renlarex.OfficeLine.Shared;
    using System;
    using System.Linq;

    public class AppLibraryCallSecurity : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                switch (this.FunctionName)
                {
                    case "SecurityLicenseEdit":
                        this.LicenseEdit(Mandant);
                        break;
                }
                // Unlike the other library calls, Execute does not log failures itself;
                // LicenseEdit logs to TraceLog and rethrows, and the exception message becomes the
                // result.
                return string.Empty;
            }
            catch (Exception ex)
            {
                return ex.Message;
            }
        }

        private void LicenseEdit(Mandant mandant)
        {
            if (!MacroTempVars.Any(p => p.Key == "_SecurityId"))
                return;
            try
            {
                var info = new ApplicationStateInfo();
                // The stored value is narrowed to short before the cast to SecurityApps.
                var appId = (SecurityParameter.SecurityApps)(short)ConversionHelper.ToInt32(MacroTempVars["_SecurityId"]);
                var appName = SecurityParameter.GetSecurityName(appId);
                SecurityHelper.LicEdit(mandant, info, appName, appId);
                // Problems that LicEdit collects in info are raised together as
                // OfficeLineException 25020 with their summary text.
                if (info.Count > 0)
                    throw new OfficeLineException(25020, info.GetDescriptionSummary());
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
    }
}
