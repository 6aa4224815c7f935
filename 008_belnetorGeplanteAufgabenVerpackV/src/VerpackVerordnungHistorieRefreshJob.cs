// Own missing class of 008 (the process behind the task key VerpackVerordnungHistorieRefresh): refreshes the
// packaging-regulation history as 105's macro HistorieExecute does, 104's manager Prepare then Execute, and
// reports through the process's Message, whose meter events the task hands on as progress.
using belnetor.Sage100.Integration;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.VerpackVerordnung.Jobs
{
    public class VerpackVerordnungHistorieRefreshJob : PrepareExecuteProcessBase
    {
        public VerpackVerordnungHistorieRefreshJob(Mandant man) : base(man) { }

        public override void Prepare()
        {
        }

        public override void Execute()
        {
            var manager = new VerpackVerordnungHistorieManager(Mandant, Message);
            manager.Prepare();
            manager.Execute();
        }
    }
}
