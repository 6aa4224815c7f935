/*
 * Runs the shifting of delivery dates for availability (Liefertermin-Verschiebung) as a job.
 * Execute takes a write semaphore under this job's own name and, only if that succeeds, builds a
 * VerfuegbarkeitLieferterminVerschiebungManager with the Mandant and the job's Message and runs
 * its Execute while the lock is held. Prepare does nothing.
 */
using Renlarex.Core.MultiUser;
using Renlarex.Core.Patterns.Messaging;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Properties;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Verfuegbarkeit;
using Renlarex.OfficeLine.Engine.Jobs;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Jobs
{
    public class VerfuegbarkeitLieferterminVerschiebungJob :  PrepareExecuteProcessBase
    {
        public VerfuegbarkeitLieferterminVerschiebungJob(Mandant man)
        : base(man)
        {

        }

        /// <summary>
        /// Execute locks on this value, so only one run of this job proceeds at a time.
        /// </summary>
        public new const string SemphoreAutoverarbeiten = "Verfügbarkeit Liefertermine verschieben Verarbeitung";

        #region IActivityProcess Members
        public override void Execute()
        {
            using (var sem = Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreAutoverarbeiten,
                                                                SemaphoreLockMode.Write))
            {
                // When another run holds the lock, the job returns without creating the manager.
                if (sem.Failed) return;

                var verfuegbarkeitLieferterminVerschiebungManager =
                    new VerfuegbarkeitLieferterminVerschiebungManager(Mandant,Message);
                verfuegbarkeitLieferterminVerschiebungManager.Execute();
            }
        }
       
        public override void Prepare()
        {

        }
        #endregion
    }
}
