namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung
{
    /// <summary>
    /// Where a labelling session runs: by hand, for a production order, an Ek/Vk document
    /// position. 092's macros pass the value as a number.
    /// </summary>
    public enum EtikettierungBereich
    {
        Manuell = 0,
        Pps = 1,
        Ek = 2,
        Vk = 3,
        // 091 names Pps this way: the device (scanner/PLC) labels the order started at its work place ("Nur Pps")
        Drucker = Pps,
        // EtikettierungData (090) names Ek this way
        EK = Ek
    }
}
