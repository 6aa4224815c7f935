/*
 * Handles an application-library call from the Office Line real-time data layer. Execute
 * dispatches on FunctionName, and the only supported name prints shipping-unit labels.
 * PrintVersandeinheit checks the macro temp variables for printer, report and label count. It then
 * builds a list of shipping-unit keys and a list of print configurations from those same variables
 * and passes both, with the Mandant, to EtikettierungHelper.PrintVersandeinheit. Failures are
 * logged and returned as a string rather than thrown, so the caller gets an empty string on
 * success and the exception message otherwise.
 */
using belnetor.Sage100.Integration.Logging;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Shared.RealTimeData.ResultObject;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Collections.Generic;
using System.Linq;


namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung.RealTimeData
{
    public class AppLibPrintFunctions : AppLibraryExecuteBase
    {
        protected override string Execute()
        {
            try
            {
                // An unknown function name reaches the default branch, and its
                // NotSupportedException is caught below and returned as the message.
                switch (this.FunctionName)
                {
                    case "VersandeinheitDrucken":
                        string _errMsg;
                        PrintVersandeinheit(out _errMsg);
                        return _errMsg;

                    default:
                        throw new NotSupportedException(string.Concat("Der Funktion '", this.FunctionName, "' in 'AppLibPrintFunctions' ist nicht unterstützt. (AppLibraryCall)"));
                }
            }
            catch (Exception exp)
            {
                TraceLog.LogException(exp);
                return exp.Message;
            }
        }

        /// <summary>
        /// This method catches its own exceptions, so Execute's catch only sees errors from the
        /// dispatch itself. errMsg stays empty when printing completes without an exception.
        /// </summary>
        private void PrintVersandeinheit(out string errMsg) {
            errMsg = string.Empty;
            try
            {
                // These checks test only that the keys exist; the values are converted later in
                // GetDruckConfigs. The shipping-unit variables are checked separately inside
                // GetVersandeinheiten.
                if (!MacroTempVars.Any(p=> p.Key == "_Drucker")) throw new ArgumentNullException("Drucker nicht übergeben");
                if (!MacroTempVars.Any(p => p.Key == "_Bericht")) throw new ArgumentNullException("Bericht nicht übergeben");
                if (!MacroTempVars.Any(p => p.Key == "_AnzahlEtiketten")) throw new ArgumentNullException("Anzahl Etiketten nicht übergeben");

                // Arguments are evaluated left to right, so a missing shipping-unit variable is
                // reported before any print configuration is built.
                EtikettierungHelper.PrintVersandeinheit(this.Mandant, GetVersandeinheiten(), GetDruckConfigs());
            }
            catch (Exception exp)
            {
                TraceLog.LogException(exp);
                errMsg = exp.Message;
            }
        }

        /// <summary>
        /// Builds one DruckConfig per label, each with Quantity 1, so the label count is the length
        /// of the list, not a quantity field. Example: _AnzahlEtiketten 2 and _AnzahlEtikettenKopie
        /// 1 give three identical entries with the same printer and report.
        /// </summary>
        private List<belnetor.Shared.Data.DruckConfig> GetDruckConfigs() {
            var retVal = new List<belnetor.Shared.Data.DruckConfig>();
            short _AnzahlEtiketten = ConversionHelper.ToInt16(MacroTempVars["_AnzahlEtiketten"]);
            // A count of zero is raised to one, so at least one entry is built. A negative count
            // leaves the loop below empty.
            if (_AnzahlEtiketten == 0) _AnzahlEtiketten = 1;
            for (int i = 0; i < _AnzahlEtiketten; i++)
            {
                retVal.Add(new belnetor.Shared.Data.DruckConfig()
                {
                    Printer = ConversionHelper.ToString(MacroTempVars["_Drucker"]),
                    Report = ConversionHelper.ToString(MacroTempVars["_Bericht"]),
                    Quantity = 1
                });
            }

            // Copies are optional. Without the key, or with a value of zero or less, no extra
            // entries are added after the regular ones.
            if (MacroTempVars.Any(p=> p.Key == "_AnzahlEtikettenKopie"))
            {
                short _AnzahlEtikettenKopie = ConversionHelper.ToInt16(MacroTempVars["_AnzahlEtikettenKopie"]);
                if (_AnzahlEtikettenKopie > 0)
                {
                    for (int i = 0; i < _AnzahlEtikettenKopie; i++) retVal.Add(new belnetor.Shared.Data.DruckConfig()
                    {
                        Printer = ConversionHelper.ToString(MacroTempVars["_Drucker"]),
                        Report = ConversionHelper.ToString(MacroTempVars["_Bericht"]),
                        Quantity = 1
                    });
                }
            }
            return retVal;
        }

        /// <summary>
        /// Accepts two input forms. The first is a single unit plus document year, joined as
        /// "&lt;unit&gt;:&lt;year&gt;" with the year passed through ToInt16. The second is a
        /// semicolon-separated list taken as given. The single form wins when both are present, and
        /// an exception is thrown when neither is.
        /// </summary>
        private List<string> GetVersandeinheiten() {
            List<string> retVal = new List<string>();

            // String.Split keeps empty segments, so "A;B;" yields three keys, the last one empty.
            // Entries from the list form get no year appended.
            if (MacroTempVars.Any(p => p.Key == "_Versandeinheit") && MacroTempVars.Any(p => p.Key == "_Belegjahr"))
                retVal.Add(string.Format("{0}:{1}",
                    ConversionHelper.ToString(MacroTempVars["_Versandeinheit"]),
                    ConversionHelper.ToInt16(MacroTempVars["_Belegjahr"])));
            else if (MacroTempVars.Any(p => p.Key == "_Versandeinheiten"))
                retVal.AddRange(ConversionHelper.ToString(MacroTempVars["_Versandeinheiten"]).Split(';').ToArray());
            else
                throw new ArgumentNullException("Versandeinheit(en) nicht übergeben");

            return retVal;
        }
    }
}
