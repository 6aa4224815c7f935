// Stand-in for the Renlarex host type Renlarex.OfficeLine.Engine.BaseCore: the base of the host's business objects,
// made with or without a company, with the error list of its last run.
using Renlarex.OfficeLine.Shared;

namespace Renlarex.OfficeLine.Engine
{
    public class BaseCore
    {
        public BaseCore() { }
        public BaseCore(Mandant man) { Man = man; }

        public Mandant Man { get; set; }
        public ApplicationStateInfo Errors { get; } = new ApplicationStateInfo();
    }
}
