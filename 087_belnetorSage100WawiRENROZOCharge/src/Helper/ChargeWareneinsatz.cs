namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Helper
{
    /// <summary>The two goods-usage lists of the batch screen (the part ids ChargenHelper dispatches on).</summary>
    public enum ChargeWareneinsatz
    {
        ChargeWareneinsatzIn,
        ChargeWareneinsatzOut
    }
}
