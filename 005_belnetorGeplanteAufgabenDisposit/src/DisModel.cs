/*
 * Runs the data-preparation step of the disposition as a scheduled task. It requires the task's
 * client to be a Mandant, takes an exclusive multi-user semaphore for that client, and reads the
 * reorganize-index flag from the task parameters. It then clears the job tables and runs the
 * disposition model on the client's main connection and transaction, releasing the semaphore
 * afterwards.
 */
using belnetor.Disposition;
using belnetor.GeplanteAufgaben.Extensibility;
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.MultiUser;
using Semaphore = Renlarex.Core.MultiUser.Semaphore;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System;
using System.Threading;
using System.Collections.Generic;

namespace belnetor.GeplanteAufgaben.Disposition
{
	[belnetor.GeplanteAufgaben.Extensibility.TaskHandlerArtibute(true, "DispositionDispoJob", "Disposition: Daten-Vorbereitung")]
    public class DisModel : TaskHandlerWithDBLoggerBase
    {
		private TaskExecutionProgressReport progressReport = null;

        public override void Execute(CancellationToken token, IProgress<TaskExecutionProgressReport> progress)
        {
			progressReport = new TaskExecutionProgressReport(this._task, "Initialisiere Prozess Disposition: Daten-Vorbereitung", 1, 0);

			Mandant mandant0 = this._man as Mandant;
            if (mandant0 == null)
            {
                throw new ArgumentNullException("Mandant");

            }
            Mandant man = mandant0;
            string semaName = "belnetor Disposition - DatenVorbereiten";
            // The lock key combines the fixed name with the client id, so runs for different
            // clients do not block each other.
            Semaphore sema = man.MultiUserServiceMain.AquireSemaphore(semaName, man.Id.ToString(), SemaphoreLockMode.Exclusive);

            // If the lock cannot be taken, the task ends without error or work.
            if (sema.Failed)
            {
                return;

            }

            string prm = ConversionHelper.ToString(progressReport.Task.Parameter).ToLower();
            // The parameter text is lowercased first, so the key lookup ignores case; only the
            // value -1 enables reindexing.
            bool reIndex = ConversionHelper.ToInt32(belnetor.Shared.FromSage.StringExpression.GetParameter(prm, "IndexReorganize".ToLower(), "0")) == -1;

            try
            {
            DisJobData.ClearTables(this._conn, null);
            global::belnetor.Disposition.DisModel dm = new global::belnetor.Disposition.DisModel();
            List<TrackMessage> msgLst = new List<TrackMessage>();
            int what = 0;
            // The flags combine to 14, selecting the bits 2, 4 and 8.
            what |= 2 | 4 | 8;

            dm.Execute(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), null, man.Id, what, msgLst, reIndex);

            }
            finally
            {
                // Releasing in finally frees the lock even when clearing or the model run throws.
                sema.Dispose();
            }
        }
    }
}
