// Stand-in for the Renlarex host: the effect class of a position type (Renlarex.OfficeLine.Wawi.Tools.PositionstypWirkung);
// Artikel: the position carries an article (article and price positions).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum PositionstypWirkung
    {
        Artikel = 1,
        Text = 2
    }
}
