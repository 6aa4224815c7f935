/*
 * Runs the Abf release job as a scheduled task. It reads settings from the task's parameter string
 * into an MdeBuildFreigabeConfig and passes that config, together with the client (Mandant), to
 * BelegfreigabeAbfJob. The job's meter events are relayed to the caller's progress sink through
 * the shared progressReport field. MeterInit swaps in a new report sized to the job's step count,
 * MeterUpdate advances it, and MeterRemove marks it complete. The handlers are attached before
 * Execute so that events raised during the run reach them.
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
	[TaskHandlerArtibute(true, "BelegfreigabeAbf", "Abf-Belege freigeben")]
	public class BelegfreigabeAbf : TaskHandlerWithDBLoggerBase
	{
		/// <summary>
		/// Replaced on each MeterInit. Until then it holds the initial report, which is used here
		/// only to reach the task's parameter string and is never reported.
		/// </summary>
		TaskExecutionProgressReport progressReport = null;

		public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
		{
			progressReport = new TaskExecutionProgressReport(_task, "Initialisiere Prozess " + _task.Bezeichnung + "...");

			Mandant Mandant = _man as Mandant;
			// The 'as' cast yields null both when no client was passed and when _man is another
			// type, so either case stops the task before any parameter is read.
			if (Mandant == null) throw new ArgumentNullException("_man", "Mandant nicht übergeben.");

			// The whole parameter string and every key are upper-cased, so key lookup ignores case
			// and every string value arrives upper-case. ReferenzTyp and ReferenzTypShortValue
			// receive the same value. PrintFreigabeBeleg and PrinterFreigabeBeleg read the
			// PrintSollbeleg and PrinterSollbeleg keys. The printer and view values have any
			// literal <PRINTERSOLLBELEG> or <TABLEVIEW> placeholder removed, so an unedited
			// template value becomes empty. The two mode fields are fixed and cannot be set by
			// parameter.
			MdeBuildFreigabeConfig MdeBuildFreigabeConfig = new MdeBuildFreigabeConfig
			{
				ReferenzTyp = StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "ReferenzTyp".ToUpper(), ""),
				ReferenzTypShortValue = StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "ReferenzTyp".ToUpper(), ""),
				PrintAbfBeleg = ConversionHelper.ToBoolean(StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "PrintAbfBeleg".ToUpper(), "")),
				PrintFreigabeBeleg = ConversionHelper.ToBoolean(StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "PrintSollbeleg".ToUpper(), "")),
				PrinterFreigabeBeleg = StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "PrinterSollbeleg".ToUpper(), "").ToUpper().Replace("<PrinterSollbeleg>".ToUpper(), ""),
				ManuelleMenge = ConversionHelper.ToBoolean(StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "ManuelleMenge".ToUpper(), "")),
				FreigabeSicht = StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "TableView".ToUpper(), "").ToUpper().Replace("<TableView>".ToUpper(), ""),
				NoCheckKreditlimit = ConversionHelper.ToBoolean(StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "NoCheckKreditlimit".ToUpper(), "0")),
				NoCheckLiefersperre = ConversionHelper.ToBoolean(StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "NoCheckLiefersperre".ToUpper(), "0")),
				CreateSemaphore = ConversionHelper.ToBoolean(StringExpression.GetParameter(ConversionHelper.ToString(progressReport.Task.Parameter).ToUpper(), "CreateSemaphore".ToUpper(), "0")),
				AutoFreigabeMode = BelegfreigabeAutomatischModus.FreigabeTrySemaphore,
				PositionFreigabeMode = BelegPositionFreigabeModus.MitPositionen,
			};

			BelegfreigabeAbfJob Job = new BelegfreigabeAbfJob(Mandant, MdeBuildFreigabeConfig);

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
				// Setting Step to Steps shows a finished meter even if fewer updates arrived than
				// MaxSteps announced.
				progressReport.Step = progressReport.Steps;
				progress.Report(progressReport);
			};

			Job.Execute();
		}
	}
}
