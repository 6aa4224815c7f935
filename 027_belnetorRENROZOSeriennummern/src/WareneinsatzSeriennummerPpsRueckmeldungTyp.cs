namespace belnetor.RENROZO.Seriennummern
{
    /// <summary>
    /// Production feedback type (ELBELORPpsRueckmeldungen.Typ) as the serial goods-usage rebuild reads it.
    /// </summary>
    public enum WareneinsatzSeriennummerPpsRueckmeldungTyp : short
    {
        PpsRmTypMaterial = 2,
        PpsRmTypFertigmeldung = 6,
        PpsRmTypVerschnitt = 7
    }
}
