namespace belnetor.Sage100.Integration.Lager
{
    /// <summary>
    /// Count method of a count list (user field USER_MDEInventurmethode of KHKIVBelege), the same
    /// values as belnetor.Mde.MdeInventurTyp.
    /// </summary>
    public enum InventurTyp : short
    {
        None = 0,
        Permanent = 1,
        Stichtag = 2,
        StichtagRest = 3
    }
}
