namespace belnetor.Sage100.Wawi.Konditionen.Preisherkunft
{
    /// <summary>
    /// Members are listed out of numeric order. The assigned numbers, not their position, define
    /// each value.
    /// </summary>
    public enum PreisherkunftTyp : short
    {
        None = 0,
        PosPreis = 1,
        PosRabatt = 2,
        PosKonditionRechnungswirksam = 3,
        PosKonditionVerdeckt = 8,
        PosKonditionRechnungsUnwirksam = 9,
        BelegRabatt = 4,
        BelegStaffelRabatt = 5,
        PosEinkaufspreis = 6,
        PosRohertrag = 7,
        PosErgebnis = 10,
        PosBedarfsdeckerEinkauf = 12,
        BelegErgebnis = 13,
        BelegErgebnis2 = 14,
        // names of the conditions' RealTimeData (069): a header-text row and the percentage kinds of a discount row
        TemplateKopftext = 15,
        LeerProzentPix = 16,
        VKProzentPix = 17,
        EKProzentPix = 18,
    }

    /// <summary>
    /// Gruppenkopf is 0, so an uninitialised value of this type means Gruppenkopf, not Standard.
    /// </summary>
    public enum PreisherkunftTemplateTypes : short
    {
        Standard = 1,
        Gruppenkopf = 0,
        Gruppenfuss = 2,
        Text = 3,
        Rabatt = 12,
        // names of the conditions' RealTimeData (069): blank and position-info rows are text rows as 066 makes them
        Leerzeile = Text,
        Positionsinfo = Text
    }

    public enum PreisherkunftPosTypes : short
    {
        None = 0,
        Preis = 1,
        Rabatt = 2,
        Text = 3,
        Einkaufspreis = 4,
        Rohertrag = 5,
        Gruppenkopf = 6,
        BedarfsdeckerEinkauf = 7,
        // names of the conditions' RealTimeData (069); its row switch lists them apart
        UndefinedPreisherkunft = None,
        ArtikelPreis = Preis,
        ArtikelRabattTyp = Rabatt,
        TemplateInfoPosition = Text,
        Verkaufsinfo = Gruppenkopf,
        Absolutrabatt = 8,
        PosRabatt = 9,
        Nachkomma = 10
    }
}
