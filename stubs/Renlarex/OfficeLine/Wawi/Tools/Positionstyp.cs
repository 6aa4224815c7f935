// Stand-in for the Renlarex host: the kind of a document position (Renlarex.OfficeLine.Wawi.Tools.Positionstyp).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum Positionstyp
    {
        Artikel = 1,
        Artikelposition = Artikel,
        Textinformation = 2,
<<<<<<< HEAD
        ArtikelText = Textinformation,
=======
        Text = Textinformation,
        Zusatztext = Textinformation,
>>>>>>> main
        Kommentar = 3,
        Dienstleistung = 4,
        Artikelkalkulation = 5,
        Reserviert = 6,
        TauschAustauschposition = 7,
        LagerpositionBiotechnologie = 8,
<<<<<<< HEAD
        // further kinds the conditions code (066) names
        Normalartikel = Artikel,
        Stkl = 9,
        Serviceartikel = 10,
        KonditionsArtikel = 11,
        VerkaufspreisTeamPositionen = 12,
        TeilfakturaAnzahlung = 13,
        Freitext = 14,
        Instruktion = 15,
        KommentarLangtext = 16,
        Zwischensumme = 17,
        Gruppensumme = 18
=======
        // names of the document control (048)
        Normal = Artikel,
        Freitext = 9,
        Lohn = 10
>>>>>>> main
    }
}
