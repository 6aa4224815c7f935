namespace belnetor.RENROZO
{
    /// <summary>
    /// Kind of a queued consumption key in abaWareneinsatzPps (column Typ).
    /// </summary>
    public enum WareneinsatzPpsType : short
    {
        Pps = 1
    }
}
