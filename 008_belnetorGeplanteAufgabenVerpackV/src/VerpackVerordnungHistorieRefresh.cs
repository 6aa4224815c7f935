/*
 * Runs the packaging-regulation history refresh job for the current Mandant and turns the job's
 * meter events into task progress reports: MeterInit starts a new report, MeterUpdate advances it
 * one step, MeterRemove marks it finished.
 */
using System;
using System.Threading;
using Renlarex.OfficeLine.Engine;
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Sage100.Wawi.VerpackVerordnung.Jobs;

namespace belnetor.GeplanteAufgaben.VerpackVerordnung
{
    [TaskHandlerArtibute(true, "VerpackVerordnungHistorieRefresh", "Aktualisierung Historie Verpack.-Verordnung")]
    public class VerpackVerordnungHistorieRefresh : TaskHandlerWithDBLoggerBase
    {
        private TaskExecutionProgressReport progressReport = null;

        public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
        {
            // Built before the handlers are attached, so an update arriving before any MeterInit
            // still has a report to change.
            this.progressReport = new TaskExecutionProgressReport(_task, "Initialisiere Prozess Aktualisierung Historie Verpack.-Verordnung...", 1, 0);
            // Throws if the company context is missing or not a Mandant, before any job exists.
            Mandant oMandant = _man as Mandant ?? throw new ArgumentNullException("Mandant");
            VerpackVerordnungHistorieRefreshJob job = new VerpackVerordnungHistorieRefreshJob(oMandant);
            job.Message.MeterInit += (s, e) =>
            {
                this.progressReport = new TaskExecutionProgressReport(_task, e.Message, e.MaxSteps, 0);
                progress.Report(this.progressReport);
            };
            job.Message.MeterUpdate += (s, e) =>
            {
                this.progressReport.Increment();
                progress.Report(this.progressReport);
            };
            job.Message.MeterRemove += (s, e) =>
            {
                // Jumps to the last step, e.g. step 7 of 10 becomes 10, so the meter shows
                // finished.
                this.progressReport.Step = this.progressReport.Steps;
                progress.Report(this.progressReport);
            };
            job.Execute();
        }
    }
}
