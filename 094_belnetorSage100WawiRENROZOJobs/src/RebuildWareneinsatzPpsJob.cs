/*
 * Rebuilds the PPS goods usage data for batches and then for serial numbers, holding one exclusive
 * semaphore across both refreshes.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Wawi.RENROZO.Chargen;
using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.RENROZO.Jobs
{
    public class RebuildWareneinsatzPpsJob : PrepareExecuteProcessBase
    {
        /// <summary>
        /// Semaphore name that keeps this rebuild to one user at a time.
        /// </summary>
        public const string SemphoreAutoverarbeiten = "Wareneinsatz PPS Ch./SerienNr.";

        public RebuildWareneinsatzPpsJob(Mandant man)
            : base(man)
        {
        }

        public override void Execute()
        {
            using (Semaphore semaphore = Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreAutoverarbeiten, SemaphoreLockMode.Exclusive))
            {
                WareneinsatzHelper.RefreshWareneinsatzPps(Mandant);
                // The serial-number helper from the Seriennummern namespace runs second, after the
                // batch refresh has returned.
                Seriennummern.WareneinsatzHelper.RefreshWareneinsatzPps(Mandant);
            }
        }

        public override void Prepare()
        {
        }
    }
}
