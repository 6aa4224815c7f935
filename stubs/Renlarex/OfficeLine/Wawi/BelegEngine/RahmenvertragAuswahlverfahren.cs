// Stand-in for the Renlarex host: how a frame contract is chosen for a position (Renlarex.OfficeLine.Wawi.BelegEngine.RahmenvertragAuswahlverfahren).
namespace Renlarex.OfficeLine.Wawi.BelegEngine
{
    // 013's automatic assignment sets the procedure to 0 and assigns under Alle_Aktuellen_Rahmenvertraege
    public enum RahmenvertragAuswahlverfahren
    {
        Alle_Aktuellen_Rahmenvertraege = 0,
        Manuelle_Zuordnung = 1
    }
}
