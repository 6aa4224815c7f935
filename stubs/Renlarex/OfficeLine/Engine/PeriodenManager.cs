// Stand-in for the Renlarex host: access to the company's periods (Renlarex.OfficeLine.Engine.PeriodenManager).
namespace Renlarex.OfficeLine.Engine
{
    public class PeriodenManager
    {
        public PeriodenManager(Mandant man) { Perioden = new Perioden(man); }

        public Perioden Perioden { get; }
    }
}
