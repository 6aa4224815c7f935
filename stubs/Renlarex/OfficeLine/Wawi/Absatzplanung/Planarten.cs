// Stand-in for the Renlarex host: the kind of a sales plan (Renlarex.OfficeLine.Wawi.Absatzplanung), stored as a number.
namespace Renlarex.OfficeLine.Wawi.Absatzplanung
{
    public enum Planarten { Temporaer = 0, Operativ = 1 }
}
