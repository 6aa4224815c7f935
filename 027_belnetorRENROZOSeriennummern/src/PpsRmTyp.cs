namespace belnetor.RENROZO.Seriennummern
{
    /// <summary>
    /// Production feedback type (ELBELORPpsRueckmeldungen.Typ).
    /// </summary>
    public enum PpsRmTyp : short
    {
        Material = 2,
        Fertigmeldung = 6,
        Verschnitt = 7
    }
}
