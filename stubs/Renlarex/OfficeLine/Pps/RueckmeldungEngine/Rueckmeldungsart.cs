// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldungsart: the kind of a production
// feedback, values as Rueckmeldungtyp (ELBELORPpsRueckmeldungen.Typ); the pallet module (019) asks for the finish report.
namespace Renlarex.OfficeLine.Pps.RueckmeldungEngine
{
    public enum Rueckmeldungsart : short
    {
        Fertigmeldung = Rueckmeldungtyp.Fertigmeldung
    }
}
