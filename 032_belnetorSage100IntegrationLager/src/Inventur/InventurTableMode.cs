namespace belnetor.Sage100.Integration.Lager.Inventur
{
    /// <summary>
    /// Which count-list tables the Inventur data classes read and write: the current ones or the
    /// history.
    /// </summary>
    public enum InventurTableMode
    {
        None = 0,
        Standard = 1,
        Historie = 2
    }
}
