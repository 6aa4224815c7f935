// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldungtyp: the kinds of a production
// feedback (values of ELBELORPpsRueckmeldungen.Typ).
namespace Renlarex.OfficeLine.Pps.RueckmeldungEngine
{
    public enum Rueckmeldungtyp : short
    {
        Arbeitsplatz = 1,
        Material = 2,
        Kosten = 3,
        ExterneBearbeitung = 5,
        Fertigmeldung = 6
    }
}

namespace Renlarex.OfficeLine.Pps.RueckmeldungEngine
{
    // Stand-in for the host type Renlarex.OfficeLine.Pps.RueckmeldungEngine.RueckmeldungTyp (kept in this file: its name
    // differs from Rueckmeldungtyp only in case): the feedback types as the numbers compared with Rueckmeldung.RueckmeldungTyp
    // (a short); 039 selects the feedback that puts the finished article into stock.
    public static class RueckmeldungTyp
    {
        public const short EinLagern = (short)Rueckmeldungtyp.Fertigmeldung;
    }
}
