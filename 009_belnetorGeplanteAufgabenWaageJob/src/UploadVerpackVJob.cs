/*
 * Runs the VerpackV order upload as a scheduled task: it gives the engine's upload process the
 * client, upload path and file extension and forwards that process's meter events as progress
 * reports.
 */
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Shared.FromSage;
using Renlarex.OfficeLine.Engine;
using System;
using System.Threading;

namespace belnetor.GeplanteAufgaben.Waage.Jobs
{
	[TaskHandlerArtibute(true, "UploadVerpackVJob", "Waage: VerpackV-Order uploaden")]
    public class UploadVerpackVJob : TaskHandlerWithDBLoggerBase
    {
        private TaskExecutionProgressReport progressReport = null;

        public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
        {
            progressReport = new TaskExecutionProgressReport(_task, "Initialisiere Prozess Waage: VerpackV-Order uploaden", 1, 0);
            Mandant man = _man as Mandant;
            if (man == null) throw new ArgumentNullException("Mandant");
            string FileExtension = StringExpression.GetParameter(progressReport.Task.Parameter, "FileExtension", "");
            // Both values come from the task's parameter string and fall back to empty strings
            // when absent.
            string UploadPath = StringExpression.GetParameter(progressReport.Task.Parameter, "UploadPath", "");

            var process = new Sage100.Waage.Jobs.UploadVerpackVJob(man, UploadPath, FileExtension);

            process.Message.MeterInit += (s, e) =>
            {
                progressReport = new TaskExecutionProgressReport(_task, e.Message, e.MaxSteps, 0);
                progress.Report(progressReport);
            };

            process.Message.MeterUpdate += (s, e) =>
            {
                // Each update adds one step to whichever report is current; until MeterInit
                // replaces it, that is the initial report with a single step.
                progressReport.Increment();
                progress.Report(progressReport);
            };

            process.Message.MeterRemove += (s, e) =>
            {
                // MeterRemove forces completion; for example, step 2 of 4 becomes 4 of 4.
                progressReport.Step = progressReport.Steps;
                progress.Report(progressReport);
            };

            process.Execute();
        }
    }
}
