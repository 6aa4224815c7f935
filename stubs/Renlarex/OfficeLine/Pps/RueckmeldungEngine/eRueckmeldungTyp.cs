// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Pps.RueckmeldungEngine.eRueckmeldungTyp: the feedback types by
// the values of ELBELORPpsRueckmeldungen.Typ; 018 picks the material withdrawal (2) and the completion (6).
namespace Renlarex.OfficeLine.Pps.RueckmeldungEngine
{
    public enum eRueckmeldungTyp : short
    {
        Materialentnahme = 2,
        Ablieferung = 6
    }
}
