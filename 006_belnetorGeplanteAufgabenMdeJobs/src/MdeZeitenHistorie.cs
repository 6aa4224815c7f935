/*
 * Moves MDE time records into history as a scheduled task. It passes the day count and selection
 * limit from the task parameters to MdeZeiten2HistorieJob and relays the job's meter events as
 * progress reports through the shared progressReport field.
 */
using System;
using System.Threading;
using Renlarex.OfficeLine.Engine;
using Renlarex.Core.Tools;
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Sage100.Wawi.Mde.Jobs;
using belnetor.Shared.FromSage;

namespace belnetor.GeplanteAufgaben.Mde.Jobs
{
	[TaskHandlerArtibute(true, "MdeZeitenHistorie", "Mde-Zeiten in Historie")]
	public class MdeZeitenHistorie : TaskHandlerWithDBLoggerBase
	{
		TaskExecutionProgressReport progressReport = null;

		public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
		{
			progressReport = new TaskExecutionProgressReport(_task, "Initialisiere Prozess " + _task.Bezeichnung + "...");

			Mandant Mandant = _man as Mandant;
			if (Mandant == null) throw new ArgumentNullException("Mandant");

			// Both values default to "0" when their key is missing. Days is read as a short and
			// SelectTopData as an int.
			short Tage = ConversionHelper.ToInt16(StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "Days".ToUpper(), "0"));
			int LimitSelect = ConversionHelper.ToInt32(StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "SelectTopData".ToUpper(), "0"));

			MdeZeiten2HistorieJob Job = new MdeZeiten2HistorieJob(Mandant, Tage, LimitSelect);

			// MeterInit must come before MeterUpdate, because until then Increment works on the
			// initial report, which was built without a step count.
			Job.Message.MeterInit += (s, e) =>
			{
				progressReport = new TaskExecutionProgressReport(_task, e.Message, e.MaxSteps);
				progress.Report(progressReport);
			};

			Job.Message.MeterUpdate += (s, e) =>
			{
				progressReport.Increment();
				progress.Report(progressReport);
			};

			Job.Message.MeterRemove += (s, e) =>
			{
				progressReport.Step = progressReport.Steps;
				progress.Report(progressReport);
			};

			Job.Execute();
		}
	}
}
