// Stand-in for the Renlarex host: where in an interval a sales plan's quantity falls (Renlarex.OfficeLine.Wawi.Absatzplanung), stored as a number.
namespace Renlarex.OfficeLine.Wawi.Absatzplanung
{
    public enum AbsatzZeitpunkte { None = 0, Beginn = 1, Mitte = 2, Ende = 3 }
}
