/*
 * Deletes the client's temporary tables through RVBData, passing Days, while holding a NoWait
 * lock; when another run holds the lock it returns without deleting.
 */
using belnetor.RENROZO.Data;
using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Engine;
using System;
using belnetor.Sage100.Wawi.RENROZO.Jobs.Properties;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.RENROZO.Jobs
{
	public class DeleteTempTablesJob : PrepareExecuteProcessBase
	{
		public const string SemphoreAutoverarbeiten = "Temp. Tabellen löschen";
		/// <summary>
		/// Passed unchanged to DeleteTempTables, so it must be set before Execute.
		/// </summary>
		public short Days;

		public DeleteTempTablesJob(Mandant man) : base(man)
		{
		}

		public override void Execute()
		{
			using (Semaphore sema = Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreAutoverarbeiten, SemaphoreLockMode.NoWait))
			{
				if (sema.Failed)
					return;
				Message.DoMeterInit(Resources.InfoProcessingProcessDeleteTempTables, 1);
				try
				{
					RVBData.DeleteTempTables(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, this.Days);
					Message.DoMeterUpdate();
				}
				catch(Exception ex)
				{
					// The exception is logged and rethrown; the meter is removed in every case.
					TraceLog.LogException(ex);
					throw;
				}
				finally
				{
					sema?.Dispose();
					Message?.DoMeterRemove();
				}
			}
		}

		public override void Prepare()
		{
		}
	}
}
