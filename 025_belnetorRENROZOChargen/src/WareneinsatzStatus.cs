namespace belnetor.RENROZO.Chargen
{
    /// <summary>
    /// Direction of a batch hierarchy: In (down to the inputs), Out (up to what an input went into).
    /// </summary>
    public enum WareneinsatzStatus : short
    {
        In = 0,
        Verbrauch = In,
        Out = 1,
        Word = Out
    }
}
