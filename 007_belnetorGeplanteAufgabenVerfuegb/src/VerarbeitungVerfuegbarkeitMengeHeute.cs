/*
 * Hosts a VerfuegbarkeitMengeHeuteJob as a scheduled task for the current Mandant and relays the
 * job's progress meter through the given IProgress. The job runs synchronously inside Execute. The
 * three lambdas pass on each meter change by reporting the shared _progressReport.
 */
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Jobs;
using Renlarex.OfficeLine.Engine;
using System;
using System.Threading;

namespace belnetor.GeplanteAufgaben.Verfuegbarkeit.Jobs
{
    [TaskHandlerArtibute(true, "VerarbeitungVerfuegbarkeitMengeHeute", "Verfügbarkeit: verfügbare Menge Heute berechnen")]
    public class VerarbeitungVerfuegbarkeitMengeHeute : TaskHandlerWithDBLoggerBase
    {
        /// <summary>
        /// Starts as a one-step report at step 0; MeterInit swaps in one sized by e.MaxSteps.
        /// </summary>
        private TaskExecutionProgressReport _progressReport = null;

        public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
        {
            _progressReport = new TaskExecutionProgressReport(_task, $"Initialisiere Prozess Verfügbare Menge Heute berechnen...", 1, 0);
            var man = _man as Mandant;
            if (man == null) throw new ArgumentNullException("Mandant");
            VerfuegbarkeitMengeHeuteJob job = new VerfuegbarkeitMengeHeuteJob(man);
            job.Message.MeterInit += (s, e) => { _progressReport = new TaskExecutionProgressReport(_task, e.Message, e.MaxSteps, 0); progress.Report(_progressReport); };
            // Adds one step per update; an update arriving before any MeterInit would advance the
            // initial one-step report.
            job.Message.MeterUpdate += (s, e) => { _progressReport.Increment(); progress.Report(_progressReport); };
            job.Message.MeterRemove += (s, e) => { _progressReport.Step = _progressReport.Steps; progress.Report(_progressReport); };
            job.Execute();
        }
    }
}
