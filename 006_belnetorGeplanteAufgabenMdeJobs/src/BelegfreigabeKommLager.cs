/*
 * Runs the job that fills picking stores (Kommissionierlager) for a list of store IDs taken from
 * the task parameter KommLagerFuellenIds. The job's meter events are reported to the progress sink
 * through the shared progressReport field.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Renlarex.OfficeLine.Engine;
using Renlarex.Core.Tools;
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Sage100.Wawi.Mde.Jobs;
using belnetor.Sage100.Wawi.Mde.Freigabe;
using belnetor.Shared.FromSage;

namespace belnetor.GeplanteAufgaben.Mde.Jobs
{
	[TaskHandlerArtibute(true, "BelegfreigabeKommLager", "Kommissionierlager füllen")]
	public class BelegfreigabeKommLager : TaskHandlerWithDBLoggerBase
	{
		TaskExecutionProgressReport progressReport = null;

		public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
		{
			progressReport = new TaskExecutionProgressReport(_task, "Initialisiere Prozess " + _task.Bezeichnung + "...");

			Mandant Mandant = _man as Mandant;
			if (Mandant == null) throw new ArgumentNullException("Mandant");

			// Spaces are removed before splitting on commas, so "3, 0, 12" becomes the entries
			// "3", "0" and "12".
			List<string> LisIdsAsText = StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "KommLagerFuellenIds".ToUpper(), "").Replace(" ", "").Split(',').ToList();

			List<int> KommLagerIds = new List<int>();
			// Entries that ConversionHelper.ToInt32 turns into zero or less are dropped, so the
			// example above yields [3, 12]. Duplicates are kept.
			LisIdsAsText.Where(id => ConversionHelper.ToInt32(id) > 0).ToList().ForEach(id => KommLagerIds.Add(ConversionHelper.ToInt32(id)));

			BelegfreigabeKommLagerJob Job = new BelegfreigabeKommLagerJob(Mandant, KommLagerIds);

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
