/*
 * Runs the job that deletes PPS release entries and forwards the job's meter events to the
 * progress sink. Its config holds only the reference type and table view read from the task
 * parameters.
 */
using System;
using System.Threading;
using Renlarex.OfficeLine.Engine;
using Renlarex.Core.Tools;
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Sage100.Wawi.Mde.Jobs;
using belnetor.Sage100.Wawi.Mde.Freigabe;
using belnetor.Shared.FromSage;

namespace belnetor.GeplanteAufgaben.Mde.Jobs
{
	[TaskHandlerArtibute(true, "BelegfreigabePpsDelete", "Freigabe PPS-Belege löschen")]
	public class BelegfreigabePpsDelete : TaskHandlerWithDBLoggerBase
	{
		TaskExecutionProgressReport progressReport = null;

		public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
		{
			progressReport = new TaskExecutionProgressReport(_task, "Initialisiere Prozess " + _task.Bezeichnung + "...");

			Mandant Mandant = _man as Mandant;
			if (Mandant == null) throw new ArgumentNullException("Mandant");

			// ReferenzTyp and ReferenzTypShortValue both receive the upper-cased ReferenzTyp
			// value. No semaphore flag is read here, so CreateSemaphore keeps whatever default
			// MdeBuildFreigabeConfig gives it.
			MdeBuildFreigabeConfig MdeBuildFreigabeConfig = new MdeBuildFreigabeConfig
			{
				ReferenzTyp = StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "ReferenzTyp".ToUpper(), ""),
				ReferenzTypShortValue = StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "ReferenzTyp".ToUpper(), ""),
				FreigabeSicht = StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "TableView".ToUpper(), "").ToUpper().Replace("<TableView>".ToUpper(), ""),
			};

			BelegfreigabePpsDeleteJob Job = new BelegfreigabePpsDeleteJob(Mandant, MdeBuildFreigabeConfig);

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
				// Jumping Step to Steps completes the meter even if fewer updates arrived than
				// MaxSteps announced.
				progressReport.Step = progressReport.Steps;
				progress.Report(progressReport);
			};

			Job.Execute();
		}
	}
}
