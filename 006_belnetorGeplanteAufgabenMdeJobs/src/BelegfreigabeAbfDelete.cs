/*
 * Runs the job that deletes Abf release entries as a scheduled task. It builds a reduced
 * MdeBuildFreigabeConfig from the task parameters and forwards the job's meter events to the
 * progress sink. The handlers share the progressReport field: MeterInit replaces it, MeterUpdate
 * increments it and MeterRemove completes it.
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
	[TaskHandlerArtibute(true, "BelegfreigabeAbfDelete", "Freigabe Abf-Belege löschen")]
	public class BelegfreigabeAbfDelete : TaskHandlerWithDBLoggerBase
	{
		TaskExecutionProgressReport progressReport = null;

		public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
		{
			progressReport = new TaskExecutionProgressReport(_task, "Initialisiere Prozess " + _task.Bezeichnung + "...");

			Mandant Mandant = _man as Mandant;
			if (Mandant == null) throw new ArgumentNullException("_man", "Mandant nicht übergeben.");

			// Only the reference type, table view and semaphore flag are set. CreateSemaphore
			// falls back to "0" when its key is absent, and the view value loses any <TABLEVIEW>
			// placeholder after upper-casing.
			MdeBuildFreigabeConfig MdeBuildFreigabeConfig = new MdeBuildFreigabeConfig
			{
				ReferenzTyp = StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "ReferenzTyp".ToUpper(), ""),
				ReferenzTypShortValue = StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "ReferenzTyp".ToUpper(), ""),
				FreigabeSicht = StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "TableView".ToUpper(), "").ToUpper().Replace("<TableView>".ToUpper(), ""),
				CreateSemaphore = ConversionHelper.ToBoolean(StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "CreateSemaphore".ToUpper(), "0")),
			};

			BelegfreigabeAbfDeleteJob Job = new BelegfreigabeAbfDeleteJob(Mandant, MdeBuildFreigabeConfig);

			// These handlers must be attached before Job.Execute, because the job raises the
			// events while it runs.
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
