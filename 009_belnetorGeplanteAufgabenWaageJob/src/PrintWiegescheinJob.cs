/*
 * Runs Wiegeschein printing as a scheduled task: it creates the engine's print process for the
 * client and forwards that process's meter events as progress reports through the shared
 * progressReport field.
 */
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Shared.FromSage;
using Renlarex.OfficeLine.Engine;
using System;
using System.Threading;

namespace belnetor.GeplanteAufgaben.Waage.Jobs
{
    [TaskHandlerArtibute(true, "PrintWiegescheinJob", "Waage: Wiegeschein(e) drucken")]
    public class PrintWiegescheinJob : TaskHandlerWithDBLoggerBase
    {
        private TaskExecutionProgressReport progressReport = null;

        public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
        {
            progressReport = new TaskExecutionProgressReport(_task, "Initialisiere Prozess Waage: Wiegeschein(e) drucken", 1, 0);
            Mandant man = _man as Mandant;
            // Throws unless the task context is a Mandant, which is the only input the print
            // process takes.
            if (man == null) throw new ArgumentNullException("Mandant");

            var process = new Sage100.Waage.Jobs.PrintWiegescheinJob(man);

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
                // Ending a meter marks the current report complete by setting Step to Steps,
                // whatever count the updates reached.
                progressReport.Step = progressReport.Steps;
                progress.Report(progressReport);
            };

            // The handlers must be attached before this call so that events raised during the run
            // are reported.
            process.Execute();
        }
    }
}
