// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Wawi.BelegBasic.Belegausgabeart: how a document is put out.
// 015 passes Anzeigeliste where MdeBeleg.Load takes the change number (0: the current state).
namespace Renlarex.OfficeLine.Wawi.BelegBasic
{
    public enum Belegausgabeart
    {
        Anzeigeliste = 0
    }
}
