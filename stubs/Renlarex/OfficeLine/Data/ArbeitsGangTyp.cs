// Stand-in for the Renlarex host: the kind of a production feedback by the values of ELBELORPpsRueckmeldungen.Typ
// (Renlarex.OfficeLine.Data.ArbeitsGangTyp; see Pps.Tool.RueckmeldungArten), as 155 GesamtFM sets them.
namespace Renlarex.OfficeLine.Data
{
    public enum ArbeitsGangTyp : short
    {
        Materiale = 2,
        Beleg = 6
    }
}
