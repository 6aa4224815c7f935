// Stand-in for the Renlarex host: a period value year * 1000 + period (Renlarex.OfficeLine.Engine.PeriodenWert).
namespace Renlarex.OfficeLine.Engine
{
    public struct PeriodenWert
    {
        public PeriodenWert(int value) { Value = value; }

        public int Value { get; }

        public static int ToJahr(int periode) => periode / 1000;

        public static explicit operator PeriodenWert(int value) => new PeriodenWert(value);
        public static bool operator <(PeriodenWert a, PeriodenWert b) => a.Value < b.Value;
        public static bool operator >(PeriodenWert a, PeriodenWert b) => a.Value > b.Value;
        public override string ToString() => Value.ToString();
    }
}
