namespace belnetor.RENROZO
{
    /// <summary>
    /// Kind of a queued consumption key in abaWareneinsatzPps (column Typ).
    /// </summary>
    public enum WareneinsatzPpsType : short
    {
        Pps = 1,
        // the queue of the serial-number goods usage (094 RebuildWareneinsatzPpsJob)
        PpsSeriennummer = 2
    }
}
