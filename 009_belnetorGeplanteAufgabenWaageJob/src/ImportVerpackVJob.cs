/*
 * Runs the VerpackV data import as a scheduled task: it passes the client, import path and file
 * extension to the engine's import process and forwards that process's meter events as progress
 * reports.
 */
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Shared.FromSage;
using Renlarex.OfficeLine.Engine;
using System;
using System.Threading;

namespace belnetor.GeplanteAufgaben.Waage.Jobs
{
    [TaskHandlerArtibute(true, "ImportVerpackVJob", "Waage: VerpackV-Daten importieren")]
    public class ImportVerpackVJob : TaskHandlerWithDBLoggerBase
    {
        private TaskExecutionProgressReport progressReport = null;

        public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
        {
            // Created before any event fires, so a MeterUpdate that arrives early still has a
            // report to increment.
            progressReport = new TaskExecutionProgressReport(_task, "Initialisiere Prozess Waage: VerpackV-Daten importieren", 1, 0);
            Mandant man = _man as Mandant;
            if (man == null) throw new ArgumentNullException("Mandant");
            // Both parameters default to an empty string when the task does not set them.
            string FileExtension = StringExpression.GetParameter(progressReport.Task.Parameter, "FileExtension", "");
            string ImportPath = StringExpression.GetParameter(progressReport.Task.Parameter, "ImportPath", "");

            var process = new Sage100.Waage.Jobs.ImportVerpackVJob(man, ImportPath, FileExtension);

            // MeterInit replaces the shared report, so later updates count against its MaxSteps;
            // with MaxSteps 5, three updates give step 3 of 5.
            process.Message.MeterInit += (s, e) =>
			{
                progressReport = new TaskExecutionProgressReport(_task, e.Message, e.MaxSteps, 0);
                progress.Report(progressReport);
            };

            process.Message.MeterUpdate += (s, e) =>
			{
                progressReport.Increment();
                progress.Report(progressReport);
            };

            process.Message.MeterRemove += (s, e) =>
			{
                progressReport.Step = progressReport.Steps;
                progress.Report(progressReport);
            };

            // The handlers are attached before this call so that events raised during the run
            // reach the progress sink.
            process.Execute();
        }
    }
}
