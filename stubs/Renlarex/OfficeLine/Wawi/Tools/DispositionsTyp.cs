// Stand-in for the Renlarex host: the kind of a disposition line (Renlarex.OfficeLine.Wawi.Tools.DispositionsTyp).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum DispositionsTyp { Reservierung = 1, Bestelldisposition = 2, Fertigungsauftrag = 80 }
}
