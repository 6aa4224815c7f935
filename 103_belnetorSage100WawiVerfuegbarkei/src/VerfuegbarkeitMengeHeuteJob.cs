/*
 * Runs the "Menge Heute" (today's quantity) availability calculation as a job. Execute takes a
 * write semaphore under this job's own name and, only if that succeeds, builds a
 * VerfuegbarkeitMengeHeuteManager with the Mandant and Message and runs its Execute while the lock
 * is held. Prepare does nothing.
 */
using Renlarex.Core.MultiUser;
using Renlarex.Core.Patterns.Messaging;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Properties;
using belnetor.Sage100.Wawi.Verfuegbarkeit;
using Renlarex.OfficeLine.Engine.Jobs;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Jobs
{
    public class VerfuegbarkeitMengeHeuteJob : PrepareExecuteProcessBase
    {
        public VerfuegbarkeitMengeHeuteJob(Mandant man)
        : base(man)
        {

        }
        #region IActivityProcess Members
        /// <summary>
        /// Execute locks on this value, so only one run of this job proceeds at a time.
        /// </summary>
        public new const string SemphoreAutoverarbeiten = "Verfügbarkeit Menge Heute Verarbeitung";
        public override void Execute()
        {

            using (var sem = Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreAutoverarbeiten,
                                                                SemaphoreLockMode.Write))
            {
                // When the lock is taken, the job ends without any calculation.
                if (sem.Failed) return;

                #region Verfuegbarkeit

                // The job's Message is passed on, so the manager reports through the same channel.
                var verfuegbarkeitMengeHeuteManager = new VerfuegbarkeitMengeHeuteManager(Mandant,Message);

                verfuegbarkeitMengeHeuteManager.Execute();
               
                #endregion

            }
               


        }
        
        public override void Prepare()
        {

        }

        #endregion

    }
}
