// Stand-in for the Renlarex host: access to the company's periods (Renlarex.OfficeLine.Engine.PeriodenManager).
namespace Renlarex.OfficeLine.Engine
{
    public class PeriodenManager
    {
        private readonly Mandant _man;

        public PeriodenManager(Mandant man) { _man = man; Perioden = new Perioden(man); }

        public Perioden Perioden { get; }
        /// <summary>The planning and overall periods (the stand-in keeps one set of company periods).</summary>
        public Perioden PeriodenPlanung => Perioden;
        public Perioden PeriodenGesamt => Perioden;

        /// <summary>The period <paramref name="anzahl"/> periods after <paramref name="wert"/> (the next rows of ELBELORMandantenPerioden).</summary>
        public PeriodenWert PeriodeAdd(int anzahl, PeriodenWert wert, bool mitAbschlussperioden)
        {
            var v = wert.Value;
            for (var i = 0; i < anzahl; i++)
            {
                var next = _man.MainDevice.Lookup.GetInt32("MIN(PeriodeGesamt)", "ELBELORMandantenPerioden", "Mandant = " + _man.Id + " AND PeriodeGesamt > " + v);
                if (next == 0) break;
                v = next;
            }
            return new PeriodenWert(v);
        }

        /// <summary>The period (year * 1000 + period) containing the date.</summary>
        public int? PeriodeCurrent(System.DateTime date, int jahr) => Perioden.Date2Periode(date);
    }
}
