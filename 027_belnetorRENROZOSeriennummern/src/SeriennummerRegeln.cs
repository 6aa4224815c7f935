namespace belnetor.RENROZO.Seriennummern
{
    /// <summary>
    /// Serial-number rule of an article (user field USER_SeriennummerRegel).
    /// </summary>
    public enum SeriennummerRegeln
    {
        None = 0,
        Manual = 1,
        Gemeinsam = 2,
        Nummerisch = 3,
        MaterialSeriennummerToFertigSeriennummer = 4,
        ProductionCapacityT15 = 6
    }
}
