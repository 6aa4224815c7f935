namespace belnetor.RENROZO.Chargen
{
    /// <summary>
    /// Batch-number rule of an article (user field USER_ChargennummerRegel).
    /// </summary>
    public enum ChargennummerRegeln
    {
        None = 0,
        Manual = 1,
        Gemeinsam = 2,
        Nummerisch = 3,
        MaterialChargeToFertigCharge = 4,
        Sonderregel = 5,
        ProductionCapacityT15 = 6
    }
}
