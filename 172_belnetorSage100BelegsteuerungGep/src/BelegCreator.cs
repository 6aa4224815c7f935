/*
 * Runs a scheduled task that reads a table view and a record type from the task's parameter
 * string, builds a BelegCreatorJob for the current Mandant, and relays the job's meter events as
 * progress reports. Meter init replaces the report with a new step count, each update increments
 * it, and remove marks it complete. The handlers are attached before job.Execute so that no event
 * is missed.
 */
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Sage100.Wawi.Belegsteuerung.Jobs;
using belnetor.Shared.FromSage;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Basic.Settings;
using System;
using System.Threading;


namespace belnetor.Sage100.Belegsteuerung.GeplanteAufgaben
{
    [TaskHandlerArtibute(true, "BelegCreator", "autom. Belegerstellung")]
    public class BelegCreator : TaskHandlerWithDBLoggerBase
    {
        private TaskExecutionProgressReport progressReport = null;
        public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
        {
            this.progressReport = new TaskExecutionProgressReport(base._task, "Initialisiere Prozess autom. Belegerstellung...", 1, 0);

            // The base Mandant must actually be a Mandant, otherwise the task aborts.
            Mandant context = base._man as Mandant;
            if (context == null)
                throw new ArgumentNullException("Mandant");

            // Both the parameter string and the key are lowercased, so the lookup ignores case but
            // the returned view name is lowercase too.
            string tableView = StringExpression.GetParameter(Renlarex.Core.Tools.ConversionHelper.ToString(this.progressReport.Task.Parameter).ToLower(), "TableView".ToLower(), "").Replace("<TableView>".ToLower(), "");
            short recordType = Renlarex.Core.Tools.ConversionHelper.ToInt16(StringExpression.GetParameter(Renlarex.Core.Tools.ConversionHelper.ToString(this.progressReport.Task.Parameter).ToLower(), "Erfassungsart".ToLower(), ""));
            BelegCreatorJob job = new BelegCreatorJob(context, tableView, recordType);

            job.Message.MeterInit += (s, e) =>
            {
                this.progressReport = new TaskExecutionProgressReport(_task, e.Message, e.MaxSteps, 0);
                progress.Report(progressReport);
            };
            job.Message.MeterUpdate += (s, e) =>
            {
                this.progressReport.Increment();
                progress.Report(progressReport);
            };

            job.Message.MeterRemove += (s, e) =>
            {
                // Jumping straight to the total marks the report finished, however many updates
                // arrived.
                this.progressReport.Step = this.progressReport.Steps;
                progress.Report(progressReport);
            };

            job.Execute();
        }
    }
}
