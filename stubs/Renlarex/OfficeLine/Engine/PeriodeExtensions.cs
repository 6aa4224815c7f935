// Stand-in for the Renlarex host: the year of the period Perioden.Date2Periode gives (year * 1000 + period); 121 reads it
// as Date2Periode(date).Jahr.
namespace Renlarex.OfficeLine.Engine
{
    public static class PeriodeExtensions
    {
        public static int Jahr(this int? periode) => PeriodenWert.ToJahr(periode.GetValueOrDefault());
    }
}
