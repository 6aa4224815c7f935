namespace belnetor.RENROZO.Chargen
{
    /// <summary>
    /// Production feedback type (ELBELORPpsRueckmeldungen.Typ) as the goods-usage rebuild reads it.
    /// </summary>
    public enum WareneinsatzChargePpsRueckmeldungTyp : short
    {
        None = 0,
        PpsRmTypArbeitsplatz = 1,
        PpsRmTypMaterial = 2,
        Freigabe = PpsRmTypMaterial,
        PpsRmTypFertigmeldung = 6,
        Start = PpsRmTypFertigmeldung,
        PpsRmTypVerschnitt = 7
    }
}
