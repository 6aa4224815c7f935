/*
 * Runs the stored procedure named by the task's "sql" parameter on the task connection, passing
 * the task's Mandant as the parameter @Mandant.
 */
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Shared.FromSage;
using Dapper;
using Renlarex.OfficeLine.Engine;
using System;
using System.Data;
using System.Threading;

namespace belnetor.GeplanteAufgaben.Shared
{
	[TaskHandlerArtibute(true, "SqlExecuter", "Executes Sql stored Procedures")]
	public class SqlExecuterJob : TaskHandlerWithDBLoggerBase
	{
		private TaskExecutionProgressReport progressReport = null;

		public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
		{
			// Reset progress
			progressReport = new TaskExecutionProgressReport(_task, "Execution...", 1, 0);
			try
			{
				string sql = _task.Parameter.GetParameter("sql", "");
				string timeoutDesc = _task.Parameter.GetParameter("timeout", "");


				int? timeout = null;
				// A non-numeric or empty timeout leaves it null, so the default command timeout
				// applies.
				if (int.TryParse(timeoutDesc, out int t))
					timeout = t;

				if (string.IsNullOrWhiteSpace(sql)) return;
				_conn.Execute(sql, new { Mandant = _task.Mandant }, commandType: CommandType.StoredProcedure, commandTimeout: timeout);
			}
			catch (Exception)
			{
				throw;
			}
			finally
			{
				// This runs even when the procedure is skipped or throws, so progress always ends
				// at step 1 of 1.
				progressReport.Step = 1;
				progress.Report(progressReport);
			}
		}
	}
}
