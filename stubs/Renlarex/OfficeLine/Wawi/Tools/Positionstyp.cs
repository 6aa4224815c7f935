// Stand-in for the Renlarex host: the kind of a document position (Renlarex.OfficeLine.Wawi.Tools.Positionstyp).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum Positionstyp
    {
        Artikel = 1,
        Artikelposition = Artikel,
        Textinformation = 2,
        Text = Textinformation,
        Zusatztext = Textinformation,
        Kommentar = 3,
        Dienstleistung = 4,
        Artikelkalkulation = 5,
        Reserviert = 6,
        TauschAustauschposition = 7,
        LagerpositionBiotechnologie = 8,
        // names of the document control (048)
        Normal = Artikel,
        Freitext = 9,
        Lohn = 10,
        // names of the packaging regulation (104)
        Endsummenartikel = 11,
        TauschgeraetLagerfaehig = 12
    }
}
