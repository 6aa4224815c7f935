/*
 * Moves MDE documents into history as a scheduled task. It reads from the task parameters the day
 * count, Sollbeleg inclusion, table view, selection limit and three per-area delete views, and
 * passes them to MdeBelege2HistorieJob. The job's meter events update the shared progressReport
 * field and are reported to the progress sink. The handlers are wired up before Execute.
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
	[TaskHandlerArtibute(true, "MdeBelegeHistorie", "Mde-Belege in Historie")]
	public class MdeBelegeHistorie : TaskHandlerWithDBLoggerBase
	{
		TaskExecutionProgressReport progressReport = null;

		public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
		{
			progressReport = new TaskExecutionProgressReport(_task, "Initialisiere Prozess " + _task.Bezeichnung + "...");

			Mandant Mandant = _man as Mandant;
			if (Mandant == null) throw new ArgumentNullException("Mandant");

			// Days defaults to "0" and is read as a short, so it must lie within −32768 to 32767.
			short Tage = ConversionHelper.ToInt16(StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "Days".ToUpper(), "0"));

			// IncludeSollbelege and SelectTopData both fall back to "0" when their key is missing
			// from the parameter string.
			bool IncludeSollbelege = ConversionHelper.ToBoolean(StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "IncludeSollbelege".ToUpper(), "0"));
			string TableView = StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "TableView".ToUpper(), "").ToUpper().Replace("<TableView>".ToUpper(), "");
			int LimitSelect = ConversionHelper.ToInt32(StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "SelectTopData".ToUpper(), "0"));

			// All three delete views strip the generic <TABLEVIEW> placeholder after the value is
			// upper-cased, not a placeholder named after their own key.
			string TableViewDeleteSollbelegeVk = StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "TableViewDeleteSollbelegeVk".ToUpper(), "").ToUpper().Replace("<TableView>".ToUpper(), "");
			string TableViewDeleteSollbelegeEk = StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "TableViewDeleteSollbelegeEk".ToUpper(), "").ToUpper().Replace("<TableView>".ToUpper(), "");
			string TableViewDeleteSollbelegePps = StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "TableViewDeleteSollbelegePps".ToUpper(), "").ToUpper().Replace("<TableView>".ToUpper(), "");

			// The delete views are set by the object initializer after the constructor has run, so
			// the constructor itself cannot see them.
			MdeBelege2HistorieJob Job = new MdeBelege2HistorieJob(Mandant, Tage, IncludeSollbelege, TableView, LimitSelect) {
				TableViewDeleteSollbelegeVk = TableViewDeleteSollbelegeVk,
				TableViewDeleteSollbelegeEk = TableViewDeleteSollbelegeEk,
				TableViewDeleteSollbelegePps = TableViewDeleteSollbelegePps,
			};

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
