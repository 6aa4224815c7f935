/*
 * Opens the reports listed in a set of print positions. Execute reads a connection id and a print
 * job id from Data and keeps only the positions whose DruckjobSubId equals the macro's temporary
 * variable _DruckjobSubId. Each such position's report is opened through a MacroProvider, with the
 * ids as parameters, the position's printer as the standard printer and the selection dialog
 * suppressed.
 */
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.ControlCenter.Host.MacroHost;
using Renlarex.OfficeLine.Data.Entities.Main.Print;
using Renlarex.OfficeLine.Shared.ClientActions;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.Shared.ControlCenter.Controller.PartControls;
using Renlarex.Shared.RealTimeData.Common;
using System;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.ClientLibraryCall
{
    /// <summary>
    /// The instance itself is passed as the sender of each report it opens.
    /// </summary>
    public class ClientLibraryCallBelegerfassungEtikettendruck : ClientLibraryExecuteBase, IOpenPartSender
    {
        public void MacroCommandFinished()
        {

        }

        public void RunMacroCommandFailed(RunCommandFailedEventArgs e)
        {

        }

        protected override string Execute()
        {
            try
            {
                // If either id or the position set is missing, nothing is opened and an empty
                // string is returned.
                if (!Data.ContainsField("ConnId")) return string.Empty;
                if (!Data.ContainsField("DruckjobId")) return string.Empty;
                if (!Data.ContainsChild("BelegerfassungEtikettendruckPositionen")) return string.Empty;

                var connId = Renlarex.Core.Tools.ConversionHelper.ToInt32(Data["ConnId"]);
                var druckjobId = Renlarex.Core.Tools.ConversionHelper.ToInt32(Data["DruckjobId"]);

                var druckjobs = (Data.GetChild("BelegerfassungEtikettendruckPositionen") as DataContainerSet);
                // The sub-id comes from the macro variables, not from the rows, so it acts as a
                // filter over the position set.
                var macroDruckjobSubId = Renlarex.Core.Tools.ConversionHelper.ToInt32(MacroTempVars["_DruckjobSubId"]);
                foreach (DataContainer druckjob in druckjobs)
                {
                    // A row missing any of these four fields is skipped without error.
                    if (!druckjob.ContainsField("Bericht")) continue;
                    if (!druckjob.ContainsField("Drucker")) continue;
                    if (!druckjob.ContainsField("Anzahl")) continue;
                    if (!druckjob.ContainsField("DruckjobSubId")) continue;

                    // Several rows may match the same sub-id; each one opens its own report.
                    if (macroDruckjobSubId != Renlarex.Core.Tools.ConversionHelper.ToInt32(druckjob["DruckjobSubId"])) continue;

                    var report = Renlarex.Core.Tools.ConversionHelper.ToString(druckjob["Bericht"]);
                    var drucker = Renlarex.Core.Tools.ConversionHelper.ToString(druckjob["Drucker"]);

                    var parameters = new NamedParameters();
                    parameters.SetParameter("rpConnId", connId);
                    parameters.SetParameter("rpDruckjobId", druckjobId);
                    // After the filter this equals the row's own DruckjobSubId.
                    parameters.SetParameter("rpDruckjobSubId", macroDruckjobSubId);
                    parameters.SetParameter("$Preview", 1);
                    parameters.SetParameter("$StandardPrinter", drucker);
                    parameters.SetParameter("$NoPrinterDialog", 1);

                    var openReportArgs = new OpenReportArguments(this, report)
                    {
                        SuppressSelectionDialog = true,
                        Parameters = parameters
                    };

                    // A new provider is built for each matching row.
                    var macroProvider = new MacroProvider(MandantBase, AppContext, ClientActions);
                    macroProvider.OpenReport(openReportArgs);
                }
                // The result is empty whether zero or many reports were opened.
                return string.Empty;

            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
