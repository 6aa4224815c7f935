/*
 * Exposes three print routines to an OfficeLine application library call, chosen by FunctionName
 * and driven entirely by values in MacroTempVars. InitDefaultPrinterClient writes the local
 * default printer name into the _PrinterFreigabebeleg slot. PrintFreigabeBelege later reads that
 * slot back as its printer, so the key is state shared between calls. Both print routines turn a
 * comma-separated key list into typed keys and hand them to PrintHelper with the current Mandant.
 * A failure is logged and its exception message returned, while success returns an empty string.
 */
namespace belnetor.Sage100.Wawi.Mde.RealTimeData
{
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Engine;
    using Renlarex.OfficeLine.Shared;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Drawing.Printing;
    using System.Linq;
    using belnetor.Mde;
    using belnetor.Sage100.Integration;
    using belnetor.Sage100.Integration.Data;
    using belnetor.Sage100.Wawi.Mde.Freigabe;
    using Renlarex.OfficeLine.Wawi.Tools;
    using belnetor.Sage100.Wawi.Mde.Freigabe.Helpers;
    using Renlarex.Core.Data;

    public class AppLibBelegfreigabe : AppLibraryExecuteBase
    {
        /// <summary>
        /// The returned string is the call's result: empty on success, otherwise an error message.
        /// An unknown FunctionName raises NotSupportedException, which the catch below turns into
        /// that message.
        /// </summary>
        protected override string Execute()
        {
            try
            {
                switch (this.FunctionName)
                {
                    case "InitDefaultPrinterClient":
                        this.InitDefaultPrinterClient(out var res0);
                        return res0;
                    case "FreigabeBelegeDrucken":
                        this.PrintFreigabeBelege(out var res1);
                        return res1;
                    case "FreigabeAbfBelegeDrucken":
                        this.PrintFreigabeAbfBelege(out var res2);
                        return res2;

                    default:
                        throw new NotSupportedException("Der Funktion '" + this.FunctionName + "' in 'AppLibBelegfreigabe' ist nicht unterstützt. (AppLibraryCall)");
                }
            }
            catch (Exception ex)
            {
                Tools.LogError(ex, new ApplicationStateInfo());
                return ex.Message;
            }
        }

        private void InitDefaultPrinterClient(out string errMsg)
        {
            errMsg = string.Empty;
            try
            {
                // The slot must already exist; its value is replaced, not read.
                if (!MacroTempVars.Any(p => p.Key == "_PrinterFreigabebeleg"))
                    throw new ArgumentNullException("Parameter für Standarddrucker nicht angegeben.");

                // A new PrintDocument starts out targeting the machine's default printer, so its
                // PrinterSettings.PrinterName yields that printer's name.
                var printerSettings = new PrintDocument();
                MacroTempVars["_PrinterFreigabebeleg"] = printerSettings.PrinterSettings.PrinterName;
            }
            catch (Exception ex)
            {
                Tools.LogError(ex, new ApplicationStateInfo());
                errMsg = ex.Message;
            }
        }

        private void PrintFreigabeBelege(out string errMsg)
        {
            errMsg = string.Empty;
            try
            {
                // With no list key there is nothing to print, and the call ends without an error
                // message.
                if (!MacroTempVars.Any(p => p.Key == "_MdeBelegeToPrint")) return;
                // Without a stored printer, an empty printer name is passed on to PrintHelper.
                var printerName = MacroTempVars.Any(p => p.Key == "_PrinterFreigabebeleg") ? ConversionHelper.ToString(MacroTempVars["_PrinterFreigabebeleg"]) : "";
                var mdeBelStrs = ConversionHelper.ToString(MacroTempVars["_MdeBelegeToPrint"]).Split(',').ToList();

                var mdeKeys = new List<MdeBelegKey>();
                // Blank entries are dropped, so "x,,y" yields two keys. Each remaining entry must
                // carry MachineID, MdeBelID and SessionID. A missing or non-numeric MdeBelID makes
                // long.Parse throw, which aborts the whole batch before PrintHelper is called.
                mdeBelStrs.Where(b => !string.IsNullOrWhiteSpace(b)).ForEach(b => mdeKeys.Add(new MdeBelegKey
                {
                    MachineID = Expression.GetParameter(b, "MachineID"),
                    MdeBelID = long.Parse(Expression.GetParameter(b, "MdeBelID")),
                    SessionID = ConversionHelper.ToInt32(Expression.GetParameter(b, "SessionID"))
                }));

                PrintHelper.PrintFreigabeBeleg(Mandant, mdeKeys, printerName);

            }
            catch (Exception ex)
            {
                Tools.LogError(ex, new ApplicationStateInfo());
                errMsg = ex.Message;
            }
        }

        private void PrintFreigabeAbfBelege(out string errMsg)
        {
            errMsg = string.Empty;
            try
            {
                // Both the list and the capture type are required; if either is missing, the
                // routine returns without printing and without an error message.
                if (!MacroTempVars.Any(p => p.Key == "_AbfBelegeToPrint")) return;
                if (!MacroTempVars.Any(p => p.Key == "_Erfassungsart")) return;
               
                var belStrs = ConversionHelper.ToString(MacroTempVars["_AbfBelegeToPrint"]).Split(',').ToList();
                var erfassungsart = (Erfassungsart)ConversionHelper.ToInt16(MacroTempVars["_Erfassungsart"]);
                var belKeys = new List<int>();
                // Only BelID is taken from each non-blank entry, converted with
                // ConversionHelper.ToInt32.
                belStrs.Where(b => !string.IsNullOrWhiteSpace(b)).ForEach(b => belKeys.Add(ConversionHelper.ToInt32(Expression.GetParameter(b, "BelID"))));

                PrintHelper.PrintAbfBeleg(Mandant, belKeys.ToList(), erfassungsart, Mandant.Benutzer.Name);
            }
            catch (Exception ex)
            {
                Tools.LogError(ex, new ApplicationStateInfo());
                errMsg = ex.Message;
            }
        }
    }
}
