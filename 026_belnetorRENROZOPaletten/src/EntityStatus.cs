namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// State of a pallet against the database: new, changed, unchanged, read.
    /// </summary>
    public enum EntityStatus
    {
        Unchanged = 0,
        Added = 1,
        Modified = 2,
        Loaded = 3
    }
}
