// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Pps.RueckmeldungEngine.PpsRueckmeldungTyp: the feedback
// types by the values of ELBELORPpsRueckmeldungen.Typ (see Pps.Tool.RueckmeldungArten); the RENROZO batches (086)
// name the start of work at a work station and the release of the finished article.
namespace Renlarex.OfficeLine.Pps.RueckmeldungEngine
{
    public enum PpsRueckmeldungTyp : short
    {
        Start = 1,
        Material = 2,
        Freigabe = 6
    }
}
