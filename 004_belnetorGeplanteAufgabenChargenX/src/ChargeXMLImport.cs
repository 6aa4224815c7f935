/*
 * Runs a scheduled task that hands the import to a ChargeXMLImportJob for the current Mandant,
 * with no task parameters, and passes the job's progress events to the caller through the shared
 * progressReport field.
 */
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Sage100.Wawi.ChargenXML.Jobs;
using Renlarex.OfficeLine.Engine;
using System;
using System.Threading;

namespace belnetor.GeplanteAufgaben.Chargen.XML
{
    [TaskHandlerArtibute(true, "ChargeXMLImport", "Import Chargen Daten (XML)")]
    public class ChargeXMLImport : TaskHandlerWithDBLoggerBase
    {
        private TaskExecutionProgressReport progressReport = null;

        public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
        {
            Mandant mandant = this._man as Mandant;
            if (mandant == null)
                throw new ArgumentNullException("Mandant");

            // Initial report with one step and none done, kept until the job's first MeterInit
            // replaces it.
            progressReport = new TaskExecutionProgressReport(_task, "Daten werden exportiert...", 1, 0);
            
            ChargeXMLImportJob chargeImportJob = new ChargeXMLImportJob(mandant);

            // Message-Handler: Dateifortschritt inital setzen
            chargeImportJob.Message.MeterInit += (s, e) =>
            {
                this.progressReport = new TaskExecutionProgressReport(_task, e.Message, e.MaxSteps, 0);
                progress.Report(this.progressReport);
            };
            
            // Message-Handler: Fortschritt erhöhen
            chargeImportJob.Message.MeterUpdate += (s, e) =>
            {
                // Advances the report built by the latest MeterInit, so updates that arrive before
                // any MeterInit count against the initial one-step report.
                this.progressReport.Increment();
                progress.Report(this.progressReport);
            };

            // Message-Handler: Prozess ist zu Ende
            // Setzt die aktuelle Schrittzahl gleich der maximalen Schritte
            chargeImportJob.Message.MeterRemove += (s, e) =>
            {
                this.progressReport.Step = this.progressReport.Steps;
                progress.Report(this.progressReport);
            };
            
            // All three handlers are attached above before the job runs, so progress from the
            // start of the run reaches the caller.
            chargeImportJob.Execute();
        }
    }
}
