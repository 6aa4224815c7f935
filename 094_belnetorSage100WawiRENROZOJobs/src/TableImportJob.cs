/*
 * Runs a TableImportManager under a NoWait lock so that shipping-unit imports do not run at the
 * same time, passing on the processing mode given to the constructor.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Wawi.RENROZO.Etikettierung.TableImport;
using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Basic;


namespace belnetor.Sage100.Wawi.RENROZO.Jobs
{
	public class TableImportJob : PrepareExecuteProcessBase
	{
		public const string SemphoreAutoverarbeiten = "Import Versandeinheiten";

		public readonly string ModeVerarbeitungPps;

		public TableImportJob(Mandant man, string modeVerarbeitungPps) : base(man)
		{
			this.ModeVerarbeitungPps = modeVerarbeitungPps;
        }

		public override void Execute()
		{
			// NoWait lock; when another import holds it, this run ends without importing.
			using (var sema = this.Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreAutoverarbeiten, SemaphoreLockMode.NoWait))
			{
				if (sema.Failed)
					return;
				// Steps run in this order: prepare, import, print, then post shipping units and
				// quantities; an exception skips the later steps and releases the lock.
				TableImportManager manager = new TableImportManager(this.Mandant, ModeVerarbeitungPps);
				manager.Prepare();
				manager.Execute();
				manager.Print();
				manager.ExecuteBuchungVersandeinheiten();
				manager.ExecuteBuchungMengen();
			}

		}

		public override void Prepare()
		{
		}
	}


}
