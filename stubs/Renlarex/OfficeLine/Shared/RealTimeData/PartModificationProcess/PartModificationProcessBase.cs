// Stand-in for the Renlarex host type Renlarex.OfficeLine.Shared.RealTimeData.PartModificationProcess.PartModificationProcessBase:
// a process the host runs before it shows a screen part; it may change the part's detail panels. Run is the host's start:
// the company, the part it shows (Context.PartContext) and its detail panels.
using Renlarex.OfficeLine.Engine;

namespace Renlarex.OfficeLine.Shared.RealTimeData.PartModificationProcess
{
    public abstract class PartModificationProcessBase
    {
        protected Mandant Mandant { get; private set; }
        protected Renlarex.Shared.RealTimeData.Common.RealTimeDataContext Context { get; private set; }

        protected abstract void Modification(DetailPartReferences detailPartRefs);

        public DetailPartReferences Run(Mandant mandant, string partContext, DetailPartReferences detailPartRefs)
        {
            Mandant = mandant;
            Context = new Renlarex.Shared.RealTimeData.Common.RealTimeDataContext(mandant) { PartContext = partContext };
            Modification(detailPartRefs);
            return detailPartRefs;
        }
    }
}
