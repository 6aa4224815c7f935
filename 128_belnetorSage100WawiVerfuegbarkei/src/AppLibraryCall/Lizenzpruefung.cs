/*
 * Chooses between editing the license and checking it by FunctionName in Execute. Execute returns
 * an empty string on success; on any exception it logs it and returns its message.
 * LizenzpruefungMain catches its own exceptions and turns a failed check into a message. Execute
 * copies that message into the "_CanceledMessage" macro variable only if that key already exists.
 * LicenseEdit collects problems in an ApplicationStateInfo and raises them as an
 * OfficeLineException, which Execute then returns as text.
 */
using System;
using Renlarex.Shared.Core;
using Renlarex.Shared.Core.Controls;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Basic.RealTimeData.AppLibraryCall;
using Renlarex.OfficeLine.Wawi.Basic.RealTimeData.Common;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.OfficeLine.Shared.RealTimeData.Internal.AppDesigner;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Wawi.Tools.RealTimeData.Common;
using Renlarex.OfficeLine.Wawi.Tools.MacroExecutionEnvironment;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.RealTimeData.AppLibraryCall
{
    public class Lizenzpruefung : Renlarex.OfficeLine.Engine.AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                switch (FunctionName)
                {
                    // These literals must stay in step with the values in
                    // AppDesignerConstants.ContextMenus.
                    case "SecurityLicenseEdit":
                        LicenseEdit(Mandant);
                        break;
                    case "LizenzpruefungVerkauf":
                    case "LizenzpruefungPps":
                        string msg;
                        LizenzpruefungMain(out msg);
                        if (!string.IsNullOrWhiteSpace(msg))
                        {
                            // Only an existing key is overwritten. Without "_CanceledMessage", a
                            // failed check still makes Execute return an empty string.
                            if (this.MacroTempVars.ContainsKey("_CanceledMessage"))
                            {
                                this.MacroTempVars["_CanceledMessage"] = msg;
                            }
                        }
                        break;
                    default:
                        throw new NotSupportedException("Der Funktion '" + FunctionName + "' in 'Lizenzpruefung' ist nicht unterstützt. (AppLibraryCall)");
                }

                return string.Empty;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                return ex.Message;
            }
        }

        private void LicenseEdit(Mandant mandant)
        {
            try
            {
                var asi = new ApplicationStateInfo();
                belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers.BasicFunctions.LizenzEdit(mandant, asi);
                // Any entry left in asi counts as failure, even if LizenzEdit returned normally.
                // The summary becomes the exception text.
                if (asi.Count > 0)
                    throw new OfficeLineException(25020,
                         asi.GetDescriptionSummary());
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // The exception is rethrown after logging, so the catch in Execute logs it a
                // second time before returning its message.
                throw;
            }
        }

        private void LizenzpruefungMain(out string licMsg)
        {
            licMsg = string.Empty;
            try
            {
                ApplicationStateInfo asi = new ApplicationStateInfo();
                // asi is read only when the check returns false. Entries left after a true result
                // are ignored.
                if (!belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers.BasicFunctions.Lizenzpruefung(Mandant, null, false, asi))
                {
                    licMsg = asi.GetDescriptionSummary();
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                licMsg = ex.Message;
            }
        }
    }
}
