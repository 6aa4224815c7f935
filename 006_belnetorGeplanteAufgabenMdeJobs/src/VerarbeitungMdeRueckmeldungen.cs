/*
 * Runs MDE feedback processing as a scheduled task. A non-Mandant client stops it with an
 * exception. Three settings taken from the task's parameter text are passed to
 * VerarbeitungMdeRueckmeldungenJob. The job's MeterInit, MeterUpdate and MeterRemove events drive
 * one shared report field, and each event reports the field after changing it.
 */
#region Usings

using System;
using System.Threading;
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Sage100.Wawi.Mde.Freigabe;
using belnetor.Sage100.Wawi.Mde.Jobs;
using belnetor.Shared.FromSage;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Basic.BLL.Extensibility;

#endregion

namespace belnetor.GeplanteAufgaben.Mde.Jobs
{
    /// <summary>
    /// Taskhandler VerarbeitungMdeRueckmeldungen
    /// Verarbeitet die MDE-Rueckmeldungen
    /// </summary>
    [TaskHandlerArtibute(true, "VerarbeitungMdeRueckmeldungen", "MDE-Rückmeldungen verarbeiten")]
    public class VerarbeitungMdeRueckmeldungen : TaskHandlerWithDBLoggerBase
    {
        /// <summary>
        /// Starts as a one-step report. It becomes a fresh report with the job's message and
        /// MaxSteps on each MeterInit.
        /// </summary>
        private TaskExecutionProgressReport progressReport = null;

        public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
        {
            //Starten
            progressReport = new TaskExecutionProgressReport(this._task, "Initialisiere Prozess MDE-Rückmeldungen verarbeiten...", 1);

            Mandant p_mandant = _man as Mandant;
            // Also reached when _man is set but is not a Mandant, because the as-cast yields null.
            if (p_mandant == null) throw new ArgumentNullException("Mandant");

            // The lookup runs on uppercased text with an uppercased key, and falls back to "0".
            // The wait setting below falls back to "5".
            short mde_error_resetminutes = ConversionHelper.ToInt16(StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "ErrorResetMinutes".ToUpper(), "0"));
            short mde_error_resetminutes_wait = ConversionHelper.ToInt16(StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "ErrorResetMinutesWait".ToUpper(), "5"));
            int mde_selecttopdata = ConversionHelper.ToInt32(StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "SelectTopData".ToUpper(), "0"));

            //Taskexecution
            VerarbeitungMdeRueckmeldungenJob mdFrz = new VerarbeitungMdeRueckmeldungenJob(p_mandant, mde_error_resetminutes, mde_error_resetminutes_wait, mde_selecttopdata);

            //Meldungen ummappen
            mdFrz.Message.MeterInit += (s, e) =>
            {
                progressReport = new TaskExecutionProgressReport(this._task, e.Message, e.MaxSteps);
                progress.Report(progressReport);
            };
            mdFrz.Message.MeterUpdate += (s, e) =>
            {
                progressReport.Increment();
                progress.Report(progressReport);
            };
            mdFrz.Message.MeterRemove += (s, e) =>
            {
                // Sets Step to the total so the report ends full. For example, 3 of 8 steps
                // becomes 8 of 8.
                progressReport.Step = progressReport.Steps;
                progress.Report(progressReport);
            };

            // The handlers must be attached before this call, or meter events raised while the job
            // runs never reach progress.
            mdFrz.Execute();
        }
    }
}
