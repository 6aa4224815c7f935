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
