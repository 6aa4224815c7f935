// Stand-in for the Renlarex host: access to the company's periods (Renlarex.OfficeLine.Engine.PeriodenManager).
namespace Renlarex.OfficeLine.Engine
{
    public class PeriodenManager
    {
        public PeriodenManager(Mandant man) { Perioden = new Perioden(man); }

        public Perioden Perioden { get; }

        /// <summary>The period (year * 1000 + period) containing the date.</summary>
        public int? PeriodeCurrent(System.DateTime date, int jahr) => Perioden.Date2Periode(date);
    }
}
