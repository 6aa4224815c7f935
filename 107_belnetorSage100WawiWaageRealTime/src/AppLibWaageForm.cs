/*
 * Runs the scale-status function when the host calls this library with the function name
 * "WaageStatus", taking the scale id from the macro variable "_WaageId". Any other function name
 * does nothing and returns an empty string. An empty string means success; any exception is logged
 * and its message is returned instead.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Tools;
using belnetor.Waage.Core;
using belnetor.Waage.WinForms;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.ApplicationFunction;
using System;

namespace belnetor.Sage100.Wawi.Waage.RealTimeData
{
    public class AppLibWaageForm : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                switch (FunctionName)
                {
                    case "WaageStatus":
                        // The macro variable is converted to an int, and a value of 0 makes
                        // WaageStatus return without doing anything.
                        WaageStatus(ConversionHelper.ToInt32(MacroTempVars["_WaageId"]));
                        break;
                }

                return string.Empty;
            }
            catch (Exception ex)
            {
                Tools.LogError(ex, new ApplicationStateInfo());
                return ex.Message;
            }
        }

        private void WaageStatus(int waageId)
        {
            if (waageId == 0)
                return;

            // Reads the "RealConnection" property from the client's ADO.NET connection through
            // reflection, so the status handler gets the underlying IDbConnection.
            var dbConn = (System.Data.IDbConnection)ReflectionHelper.GetPropertyValue(Mandant.MainDevice.ConnectionAdoNet, "RealConnection");

            var response = FormsHandler.WaageStatus(dbConn, Mandant.Benutzer.Name, Mandant.Id, waageId, 0);

            if (response == null)
                return;
        }
    }
}
