/*
 * Runs the PPS release job as a scheduled task. Task parameters become an MdeBuildFreigabeConfig,
 * which goes with the client to BelegfreigabePpsJob. The job's MeterInit, MeterUpdate and
 * MeterRemove events are turned into progress reports. Unlike the Abf handler, it sets no Abf
 * printing, manual quantity, credit-limit or delivery-block options. It uses the same fixed
 * semaphore release mode and release with positions.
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
	[TaskHandlerArtibute(true, "BelegfreigabePps", "PPS-Belege freigeben")]
	public class BelegfreigabePps : TaskHandlerWithDBLoggerBase
	{
		TaskExecutionProgressReport progressReport = null;

		public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
		{
			progressReport = new TaskExecutionProgressReport(_task, "Initialisiere Prozess " + _task.Bezeichnung + "...");

			Mandant Mandant = _man as Mandant;
			// Throws when _man is null or is not a Mandant, before any job is built.
			if (Mandant == null) throw new ArgumentNullException("Mandant");

			// Keys and values are upper-cased. The print flag and the printer come from the
			// PrintSollbeleg and PrinterSollbeleg keys, and the printer and view values have their
			// literal placeholder removed.
			MdeBuildFreigabeConfig MdeBuildFreigabeConfig = new MdeBuildFreigabeConfig
			{
				ReferenzTyp = StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "ReferenzTyp".ToUpper(), ""),
				ReferenzTypShortValue = StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "ReferenzTyp".ToUpper(), ""),
				PrintFreigabeBeleg = ConversionHelper.ToBoolean(StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "PrintSollbeleg".ToUpper(), "")),
				PrinterFreigabeBeleg = StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "PrinterSollbeleg".ToUpper(), "").ToUpper().Replace("<PrinterSollbeleg>".ToUpper(), ""),
				FreigabeSicht = StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "TableView".ToUpper(), "").ToUpper().Replace("<TableView>".ToUpper(), ""),
				CreateSemaphore = ConversionHelper.ToBoolean(StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "CreateSemaphore".ToUpper(), "0")),
				AutoFreigabeMode = BelegfreigabeAutomatischModus.FreigabeTrySemaphore,
				PositionFreigabeMode = BelegPositionFreigabeModus.MitPositionen,
			};

			BelegfreigabePpsJob Job = new BelegfreigabePpsJob(Mandant, MdeBuildFreigabeConfig);

			Job.Message.MeterInit += (s, e) =>
			{
				// A fresh report per MeterInit resets the count to the job's MaxSteps, so later
				// increments count against that total.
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
