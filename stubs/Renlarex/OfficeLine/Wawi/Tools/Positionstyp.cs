// Stand-in for the Renlarex host: the kind of a document position (Renlarex.OfficeLine.Wawi.Tools.Positionstyp).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum Positionstyp
    {
        Artikel = 1,
        Artikelposition = Artikel,
        Textinformation = 2,
        ArtikelText = Textinformation,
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
        Standard = Artikel,
        Standardposition = Artikel,
        Freitext = 9,
        Lohn = 10,
        // further kinds the conditions code (066) names
        Normalartikel = Artikel,
        Stkl = 11,
        Serviceartikel = 12,
        KonditionsArtikel = 13,
        VerkaufspreisTeamPositionen = 14,
        TeilfakturaAnzahlung = 15,
        Instruktion = 16,
        KommentarLangtext = 17,
        Zwischensumme = 18,
        Gruppensumme = 19,
        Stueckliste = Stkl,
        // names of the packaging regulation (104)
        Endsummenartikel = 20,
        TauschgeraetLagerfaehig = 21,
        // names of the reservations (037): delivered article, free article, resource of a production order
        Lieferartikel = Artikel,
        Frei = 22,
        Ressource = 23,
        // names of the account-article rules (056)
        Textposition = Textinformation,
        Belegposition_Text = Textinformation,
        // names of the reservation capture (043): article (material), wage (working time) and service positions
        Material = Artikel,
        Arbeitszeit = Lohn,
        // names of the availability check (101): representatives of bill-of-material lines, production order levels
        StueckVertreter = 24,
        StrukturArtikelVertreter = 25,
        FertigungsauftragStufe1 = 26,
        FertigungsauftragStufe2 = 27,
        // a production line of a sales document (128)
        Fertigung = 28,
        Serviceposition = Serviceartikel,
        // names of the reservation handlers (042)
        Kombinationsposition = Stkl,
        Vorlauf = 27,
        Fremdartikelstueckliste = 28,
        // name of the pallet code (095): the header line of a bill of materials
        Stuecklistenheader = Stkl,
        // name of the availability (101)
        ArtikelOhneBestand = Artikel,
        // name of the external manufacturing with pallets (039): the article positions of the delivery
        ArtikelOhneReferenz = Artikel,
        // names of the conditions' RealTimeData (069): bill-of-materials and variant articles
        Stücklistenartikel = Stkl,
        Variantenartikel = Artikel,
        // name of the price entry (058): a text article line, kept apart from Artikel as its filter lists both
        Textait = 29,
        // name of the batch handlers (018)
        abaEnumPositionsTypArtikel = Artikel
    }
}
