namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Order in which pallets are taken from stock: none, first in first out, last in first out, best before date.
    /// </summary>
    public enum PalettenEntnahmeMode
    {
        None = 0,
        FIFO = 1,
        LIFO = 2,
        MHD = 3
    }
}
