/*
 * Lists the client's printers into a macro variable. Execute handles only the "GetPrinters"
 * function name and stores the joined printer names under "_ClientPrinters" in MacroTempVars,
 * adding the key or overwriting it. It returns an empty string on success or for any other name,
 * and the exception message if a step throws.
 */
using belnetor.Shared;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.ClientActions;
using System;
using System.Linq;

namespace belnetor.Sage100.RealTimeData.ClientLibrary
{
    public class ClientLibraryDrucker : ClientLibraryExecuteBase
    {
        protected override string Execute()
        {
            var returnValue = string.Empty;

            try
            {
                string printers;

                switch (FunctionName)
                {
                    case "GetPrinters":
                        printers = string.Empty;
                        var printerList = PrintersData.GetPrinterList();
                        // Each name gets a trailing ';', so ["A", "B"] gives "A;B;" and an empty
                        // list leaves an empty string.
                        printerList.ForEach(p => { printers = printers + p + ";"; });

                        if (!MacroTempVars.Any(p => p.Key == "_ClientPrinters"))
                            MacroTempVars.Add("_ClientPrinters", printers);
                        else MacroTempVars["_ClientPrinters"] = printers;
                        break;
                }
            }
            catch (Exception ex)
            {
                returnValue = ex.Message;
            }
            return returnValue;
        }
    }
}
