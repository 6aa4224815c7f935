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
        Historie = 2,
        // names of 077: the history as archive; the count list opened for the devices (its live table, with no stock refresh)
        Archiv = Historie,
        Protocol = 3
    }
}
