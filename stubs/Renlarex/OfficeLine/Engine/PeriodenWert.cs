// Stand-in for the Renlarex host: a period value year * 1000 + period (Renlarex.OfficeLine.Engine.PeriodenWert).
namespace Renlarex.OfficeLine.Engine
{
    public static class PeriodenWert
    {
        public static int ToJahr(int periode) => periode / 1000;
    }
}
