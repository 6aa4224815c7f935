// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Pps.RueckmeldungEngine.RueckmeldungTypType: the feedback types
// by the values of ELBELORPpsRueckmeldungen.Typ (see Pps.Tool.RueckmeldungArten); 084 compares feedback types with Artikel.
namespace Renlarex.OfficeLine.Pps.RueckmeldungEngine
{
    public enum RueckmeldungTypType : short
    {
        Arbeitsplatz = 1,
        Material = 2,
        Artikel = 6,
        // 078 books offcut feedback
        Verschnitt = 7
    }
}
