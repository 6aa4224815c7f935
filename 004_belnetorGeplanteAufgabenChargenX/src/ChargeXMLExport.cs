/*
 * Runs a scheduled task that hands the export to a ChargeXMLExportJob for the current Mandant and
 * passes the job's progress on to the caller. Execute checks the Mandant, reads StartImport and
 * TableView from the task's parameter string, and builds the job. It attaches three event handlers
 * that share the progressReport field, and only then starts the job.
 */
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Sage100.Wawi.ChargenXML.Jobs;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using System;
using System.Threading;
using static belnetor.Shared.FromSage.StringExpression;

namespace belnetor.GeplanteAufgaben.Chargen.XML
{
    [TaskHandlerArtibute(true, "ChargeXMLExport", "Export Chargen Daten (XML)")]
    public class ChargeXMLExport : TaskHandlerWithDBLoggerBase
    {
        /// <summary>
        /// Replaced on each MeterInit, so the update and remove handlers act on the report for the
        /// job's latest phase.
        /// </summary>
        private TaskExecutionProgressReport progressReport = null;

        public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
        {
            Mandant mandant = this._man as Mandant;
            if (mandant == null)
                throw new ArgumentNullException("Mandant");

            progressReport = new TaskExecutionProgressReport(_task, "Daten werden exportiert...", 1, 0);

            // Parameter holen
            bool startImport = ConversionHelper.ToBoolean(this.progressReport.Task.Parameter.ToUpper().GetParameter("StartImport".ToUpper(), ""));
            // Both the parameter string and the key are upper-cased, so the name match ignores
            // case, and the TableView value reaches the job in upper case too.
            string tableView = this.progressReport.Task.Parameter.ToUpper().GetParameter("TableView".ToUpper(), "");
            if (string.IsNullOrEmpty(tableView))
                throw new ArgumentNullException("TableView", "Parameter für Datenherkunft nicht angegeben.");
            
            // Export-Job erstellen
            ChargeXMLExportJob chargeImportJob = new ChargeXMLExportJob(mandant, tableView, startImport);

            // Message-Handler: Dateifortschritt inital setzen
            chargeImportJob.Message.MeterInit += (s, e) =>
            {
                this.progressReport = new TaskExecutionProgressReport(_task, e.Message, e.MaxSteps, 0);
                progress.Report(this.progressReport);
            };

            // Message-Handler: Fortschritt erhöhen
            chargeImportJob.Message.MeterUpdate += (s, e) =>
            {
                this.progressReport.Increment();
                progress.Report(this.progressReport);
            };

            // Message-Handler: Prozess ist zu Ende
            // Setzt die aktuelle Schrittzahl gleich der maximalen Schritte
            chargeImportJob.Message.MeterRemove += (s, e) =>
            {
                // Example: with MaxSteps 10 and only 7 updates received, the report jumps from 7
                // to 10 of 10, so the task ends as complete.
                this.progressReport.Step = this.progressReport.Steps;
                progress.Report(this.progressReport);
            };

            chargeImportJob.Execute();
        }
    }
}
