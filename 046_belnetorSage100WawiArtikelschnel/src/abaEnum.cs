namespace belnetor.Artikelschnellerfassung.abaEnum
{
    /// <summary>
    /// Which history the quick article entry shows: the documents of the sales (VK) or purchase (EK) side, the
    /// document kind the rows are taken into (In…, Zusatzpos…, VersteckParameter…) and older rows.
    /// </summary>
    public enum HistorieModus
    {
        None = 0,
        VK = 1,
        EK = 2,
        InVK = 3,
        InEK = 4,
        ZusatzposVK = 5,
        ZusatzposEK = 6,
        VersteckParameterVK = 7,
        VersteckParameterEK = 8,
        Aeltere = 9,
        AeltereEK = 10
    }

    /// <summary>How a sales position's quantity is entered (company property of the extensions).</summary>
    public enum ManPropErweiterungenMengeVKPos
    {
        Menge = 0,
        MengeVP = 1
    }
}
