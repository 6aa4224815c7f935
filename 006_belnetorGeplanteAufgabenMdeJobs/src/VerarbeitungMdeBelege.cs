/*
 * Runs MDE document processing as a scheduled task. It checks that the task's client is a Mandant,
 * reads three numeric settings from the task's parameter text, passes them to
 * VerarbeitungMdeBelegeJob and runs it. The job's meter events are mapped onto the shared
 * progressReport field, which each event replaces, advances or completes before passing it to
 * progress.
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
	/// Taskhandler VerarbeitungMdeBelege
	/// Verarbeitet die MDE-Belege
	/// </summary>
    [TaskHandlerArtibute(true, "VerarbeitungMdeBelege", "MDE-Belege verarbeiten")]
    public class VerarbeitungMdeBelege : TaskHandlerWithDBLoggerBase
    {
        /// <summary>
        /// Replaced on every MeterInit. MeterUpdate and MeterRemove change whichever instance is
        /// current, so an update that arrives before any init advances the one-step start report.
        /// </summary>
        private TaskExecutionProgressReport progressReport = null;

        public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
        {
            //Starten
            progressReport = new TaskExecutionProgressReport(this._task, "Initialisiere Prozess MDE-Belege verarbeiten...", 1);

            Mandant p_mandant = _man as Mandant;
            if (p_mandant == null) throw new ArgumentNullException("Mandant");

            // Both the key and the parameter text are uppercased, so they are compared in the same
            // case. A missing key gives the default: 0 here and for SelectTopData, 5 for the wait.
            short mde_error_resetminutes = ConversionHelper.ToInt16(StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "ErrorResetMinutes".ToUpper(), "0"));
            short mde_error_resetminutes_wait = ConversionHelper.ToInt16(StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "ErrorResetMinutesWait".ToUpper(), "5"));
            int mde_selecttopdata = ConversionHelper.ToInt32(StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "SelectTopData".ToUpper(), "0"));

            //Taskexecution
            VerarbeitungMdeBelegeJob mdFrz = new VerarbeitungMdeBelegeJob(p_mandant, mde_error_resetminutes, mde_error_resetminutes_wait, mde_selecttopdata);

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
                // Forces completion. With MaxSteps 10 and only 7 updates, Step jumps from 7 to 10.
                progressReport.Step = progressReport.Steps;
                progress.Report(progressReport);
            };

            mdFrz.Execute();
        }
    }
}
