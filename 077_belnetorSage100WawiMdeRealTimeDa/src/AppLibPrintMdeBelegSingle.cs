/*
 * Prints one MDE record on request of an application library call. Execute accepts only the
 * function name MdeBelegDrucken. PrintMdeBeleg loads the record identified by three MacroTempVars
 * values and passes it to BelegPrintFunctions.PrintMdeBeleg. Errors are logged and returned as the
 * message, and an empty string means success.
 */
namespace belnetor.Sage100.Wawi.Mde.RealTimeData
{
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Engine;
    using Renlarex.OfficeLine.Shared;
    using System;
    using System.Linq;
    using belnetor.Mde;
    using belnetor.Sage100.Integration;
    using belnetor.Sage100.Integration.Data;
    using belnetor.Sage100.Wawi.Mde.Print;

    public class AppLibPrintMdeBelegSingle : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                switch (this.FunctionName)
                {
                    case "MdeBelegDrucken":
                        this.PrintMdeBeleg(out var res);
                        return res;

                    default:
                        throw new NotSupportedException("Der Funktion '" + this.FunctionName + "' in 'AppLibPrintMdeBelegSingle' ist nicht unterstützt. (AppLibraryCall)");
                }
            }
            catch (Exception ex)
            {
                Tools.LogError(ex, new ApplicationStateInfo());
                return ex.Message;
            }
        }

        private void PrintMdeBeleg(out string errMsg)
        {
            errMsg = string.Empty;
            try
            {
                // The three identifying keys are checked in this order, so the first missing one
                // determines the returned message.
                if (!MacroTempVars.Any(p => p.Key == "_pMdeBelId")) throw new ArgumentNullException("Beleg nicht übergeben (MdeBelID).");
                if (!MacroTempVars.Any(p => p.Key == "_pSessionId")) throw new ArgumentNullException("Beleg nicht übergeben (SessionID).");
                if (!MacroTempVars.Any(p => p.Key == "_pMachineId")) throw new ArgumentNullException("Beleg nicht übergeben (MachineID).");

                // The record is read through the main device's current connection and transaction
                // in TableMode.InUse. The session ID is converted to Int32 and the MdeBelID is
                // parsed as long, so a non-numeric ID throws before anything is printed. The
                // printer name and the preview flag come from _pDrucker and _pDruckvorschau.
                BelegPrintFunctions.PrintMdeBeleg(
                    Mandant,
                    MdeBelegeData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, ConversionHelper.ToInt32(MacroTempVars["_pSessionId"]),
                        ConversionHelper.ToString(MacroTempVars["_pMachineId"]), long.Parse(ConversionHelper.ToString(MacroTempVars["_pMdeBelId"])), belnetor.Mde.TableMode.InUse),
                    ConversionHelper.ToString(MacroTempVars["_pDrucker"]),
                    false,
                    ConversionHelper.ToBoolean(MacroTempVars["_pDruckvorschau"]));
            }
            catch (Exception ex)
            {
                Tools.LogError(ex, new ApplicationStateInfo());
                errMsg = ex.Message;
            }
        }
    }
}
