namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung
{
    /// <summary>
    /// Where a labelling session runs: by hand, for a production order, an Ek/Vk document
    /// position, or at a device (scanner/PLC, 091). 092's macros pass the value as a number.
    /// </summary>
    public enum EtikettierungBereich
    {
        Manuell = 0,
        Pps = 1,
        Ek = 2,
        Vk = 3,
        Drucker = 4,
        // EtikettierungData (090) names Ek this way
        EK = Ek
    }
}
