namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Helper
{
    /// <summary>
    /// When the batch number of a feedback is written back to its production order (company property 250203894).
    /// </summary>
    public enum ChargennummerSaveToFaBeleg : short
    {
        Niemals = 0,
        Start = 1,
        Rueck = 2,
        StartAndRueck = 3
    }
}
