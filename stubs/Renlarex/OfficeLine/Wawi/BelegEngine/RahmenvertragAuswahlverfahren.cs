// Stand-in for the Renlarex host: how a frame contract is chosen for a position (Renlarex.OfficeLine.Wawi.BelegEngine.RahmenvertragAuswahlverfahren).
namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    public enum RahmenvertragAuswahlverfahren
    {
        Automatische_Zuordnung = 0,
        Alle_Aktuellen_Rahmenvertraege = 1,
        Manuelle_Zuordnung = 2
    }
}
