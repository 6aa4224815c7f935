// Stand-in for the Renlarex host: the feedback kinds of order positions by the values of ELBELORPpsRueckmeldungen.Typ
// (Renlarex.OfficeLine.Pps.Tool.PositionenTypen; see RueckmeldungArten), as 155 reads them.
namespace Renlarex.OfficeLine.Pps.Tool
{
    public enum PositionenTypen : short
    {
        Arbeitsgang = 1
    }
}
