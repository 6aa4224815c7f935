/*
 * Prints location labels through the shared print engine from a macro call. The label range, copy
 * count, report, printer, sort option and preview flag are read from the incoming named
 * parameters. They are turned into report parameters plus a print configuration and handed to
 * PrintEngine.PrintReport in one synchronous call. The incoming parameters are returned unchanged,
 * and success or failure is signalled only through the cancel flag and message.
 */
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Print;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using System;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.MacroProcesses
{
    // Makro-Ablauf: EtikettenDruckLagerplatz
    public class EtikettenDruckLagerplatz : MacroProcessBase
    {
        protected override string Name
        {
            get { return "EtikettenDruckLagerplatz"; }
        }

        /// <summary>
        /// Any exception from reading, converting or printing is caught below, so the caller never
        /// sees it thrown. Instead it gets cancel set to true and the exception text as the
        /// message.
        /// </summary>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                var lagerVon = ConversionHelper.ToString(parameters.TryGetItem("LagerVon").Value);
                var lagerBis = ConversionHelper.ToString(parameters.TryGetItem("LagerBis").Value);
                var lagerplatzVon = ConversionHelper.ToInt32(parameters.TryGetItem("LagerplatzVon").Value);
                var lagerplatzBis = ConversionHelper.ToInt32(parameters.TryGetItem("LagerplatzBis").Value);
                var anzahl = ConversionHelper.ToInt32(parameters.TryGetItem("Anzahl").Value);
                var report = ConversionHelper.ToString(parameters.TryGetItem("Bericht").Value);
                var drucker = ConversionHelper.ToString(parameters.TryGetItem("Drucker").Value);
                var sortierung = ConversionHelper.ToString(parameters.TryGetItem("Sortierung").Value);
                var vorschau = ConversionHelper.ToBoolean(parameters.TryGetItem("Vorschau").Value);

                // Selektions-Parameter für den Bericht ergänzen
                var reportParams = new NamedParameters();
                // rpAnzahl and rpSortierung are always sent, even when the inputs are empty, while
                // the range parameters further down are added only under conditions.
                reportParams.Add(new NamedParameter() { Name = "rpAnzahl", DataType = DataTypeSimple.Int, Value = anzahl.ToString() });
                reportParams.Add(new NamedParameter() { Name = "rpSortierung", DataType = DataTypeSimple.Bool, Value = sortierung.ToString() });
                // Steuer-Parameter für den Bericht (Selektion, Drucker-Abfrage)
                reportParams.Add(new NamedParameter() { Name = "$NoSelection", DataType = DataTypeSimple.Bool, Value = 1.ToString() });
                reportParams.Add(new NamedParameter() { Name = "$NoPrinterDialog", DataType = DataTypeSimple.Bool, Value = 1.ToString() });

                // A location bound of zero or less is left out rather than sent, so LagerplatzVon
                // 0 with LagerplatzBis 50 passes only rpLagerplatzBis. The storage bounds likewise
                // skip null, empty or whitespace text.
                if (lagerplatzVon > 0) reportParams.Add(new NamedParameter() { Name = "rpLagerplatzVon", DataType = DataTypeSimple.Int, Value = lagerplatzVon.ToString() });
                if (lagerplatzBis > 0) reportParams.Add(new NamedParameter() { Name = "rpLagerplatzBis", DataType = DataTypeSimple.Int, Value = lagerplatzBis.ToString() });
                if (!String.IsNullOrWhiteSpace(lagerVon)) reportParams.Add(new NamedParameter() { Name = "rpLagerVon", DataType = DataTypeSimple.String, Value = lagerVon.ToString() });
                if (!String.IsNullOrWhiteSpace(lagerBis)) reportParams.Add(new NamedParameter() { Name = "rpLagerBis", DataType = DataTypeSimple.String, Value = lagerBis.ToString() });

                // Standard-properties für den Aufruf der Druckfunktion
                var druckConfig = new DruckConfig
                {
                    Quantity = (Int16)anzahl,
                    Printer = drucker,
                    Preview = vorschau,
                    Report = report,
                    PrintAsynch = false
                };

                // Drucken
                PrintEngine pe = new PrintEngine();
                // PrintAsynch false makes this call block until printing returns, so the cancel
                // values set after it reflect the finished call. Quantity is a narrowing Int16
                // cast of Anzahl, which in an unchecked context wraps, e.g. 40000 becomes -25536.
                pe.PrintReport(Mandant, druckConfig, reportParams, "Abf");

                cancel = false;
                cancelMessage = string.Empty;
                return parameters;
            }
            catch (Exception ex)
            {
                cancel = true;
                cancelMessage = ex.Message;
                return parameters;
            }
        }

        protected override void Prepare() { }
    }
}
