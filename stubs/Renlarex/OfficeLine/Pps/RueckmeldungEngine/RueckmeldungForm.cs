// Stand-in for the Renlarex host: the forms of a production feedback (Renlarex.OfficeLine.Pps.RueckmeldungEngine.RueckmeldungForm),
// compared with Rueckmeldung.RueckmeldungTyp (ELBELORPpsRueckmeldungen.Typ): material withdrawal 2, delivery of the
// finished goods 6 (the codes of 188's RueckmeldungsTypen); the withdrawal booked with a finish report gets 9.
namespace Renlarex.OfficeLine.Pps.RueckmeldungEngine
{
    public static class RueckmeldungForm
    {
        public const short Gemischtes_Material = 2;
        public const short Ablieferung = 6;
        public const short Fertigmeldung = 9;
    }
}
