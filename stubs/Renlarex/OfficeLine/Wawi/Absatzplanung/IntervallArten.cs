// Stand-in for the Renlarex host: the interval of a sales plan's positions (Renlarex.OfficeLine.Wawi.Absatzplanung), stored as a number.
namespace Renlarex.OfficeLine.Wawi.Absatzplanung
{
    public enum IntervallArten { None = 0, Jahr = 1, Quartal = 2, Monat = 3, OfficeLinePeriode = 4, Woche = 5, Tag = 6 }
}
