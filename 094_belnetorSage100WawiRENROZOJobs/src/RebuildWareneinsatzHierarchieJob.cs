/*
 * Runs a rebuild of the Wareneinsatz hierarchy for one Mandant as a job. The constructor stores
 * the timeout and the complete-rebuild flag, and Prepare does nothing. Execute takes a multi-user
 * semaphore, then passes both values to WareneinsatzHierarchieHelper.RebuildHierarchie.
 */
using belnetor.RENROZO.Chargen;
using belnetor.Sage100.Wawi.RENROZO.Chargen;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Sage100.Wawi.RENROZO.Verarbeitung;
using Renlarex.OfficeLine.Data;
using System.Data.SqlClient;
using Renlarex.OfficeLine.Engine;


namespace belnetor.Sage100.Wawi.RENROZO.Jobs
{
    public class RebuildWareneinsatzHierarchieJob : Integration.PrepareExecuteProcessBase
    {
        public const string SemphoreAutoverarbeiten = "Wareneinsatz Chargen";
        public int? Timeout { get; }
        public bool RebuildComplete { get; }

        public RebuildWareneinsatzHierarchieJob(Mandant man, int? timeout, bool rebuildComplete) : base(man)
        {
            Timeout = timeout;
            RebuildComplete = rebuildComplete;
        }

        public override void Execute()
        {
            // The semaphore is disposed when the using block ends, whether RebuildHierarchie
            // returns or throws.
            using (Mandant.MultiUserServiceMain.AquireSemaphore($"{SemphoreAutoverarbeiten}", 
                Renlarex.Core.MultiUser.SemaphoreLockMode.Block))
            {

                WareneinsatzHierarchieHelper j = new WareneinsatzHierarchieHelper(Mandant, Timeout, RebuildComplete);
                j.RebuildHierarchie();
            }
        }

        public override void Prepare()
        {
        }
    }
}
