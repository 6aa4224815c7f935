// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Pps.RueckmeldungEngine.Basic.PpsRueckmeldeTyp: the feedback types
// by the values of ELBELORPpsRueckmeldungen.Typ; 173 reads the batches of the material withdrawals (2) of an order.
namespace Renlarex.OfficeLine.Pps.RueckmeldungEngine.Basic
{
    public enum PpsRueckmeldeTyp : short
    {
        PositiveRueckmeldung = 2
    }
}
