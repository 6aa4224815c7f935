/*
 * Dispatches two license operations by function name. Both read an ID parameter from CustomParam
 * and cast it to a DispoKonstanten.Security.SecurityApps value. SecurityLicenseEdit passes that
 * value to SecurityHelper.LicenseEdit, and SecurityLicenseValid checks it through
 * SecurityHelper.LicenseValid. An empty string means success or an unhandled name. Exceptions are
 * logged and their message returned.
 */
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System;
using System.Linq;
using belnetor.Sage100.Wawi.Disposition.Helpers;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.AppLibraryCalls
{
    public class Security : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            TraceLog.LogVerbose("belnetor.Sage100.Wawi.Disposition.RealTimeData.AppLibraryCalls.Security.Execute...");
            try
            {
                switch (FunctionName)
                {
                    case "SecurityLicenseEdit":
                        Int16 IdEdit = ConversionHelper.ToInt16(Expression.GetParameter(CustomParam, "ID"));
                        SecurityHelper.LicenseEdit(Mandant, (DispoKonstanten.Security.SecurityApps) IdEdit);
                        break;
                    case "SecurityLicenseValid":
                        Int16 ID = ConversionHelper.ToInt16(Expression.GetParameter(CustomParam, "ID"));
                        ApplicationStateInfo applicationStateInfo = new ApplicationStateInfo();
                        // When the check fails, the details gathered in applicationStateInfo are
                        // returned if any exist. Otherwise a fixed German text saying the license
                        // check failed is returned.
                        bool lice = SecurityHelper.LicenseValid(Mandant, (DispoKonstanten.Security.SecurityApps) ID, false,
                            applicationStateInfo);
                        if (!lice)
                        {
                            if (applicationStateInfo.Any()) return applicationStateInfo.GetDescriptionSummary();
                            else return "Lizenzprüfung fehlgeschlagen.";
                        }

                        break;

                }

                return string.Empty;
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                return e.Message;
            }
        }
    }
}
