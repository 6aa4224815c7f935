namespace belnetor.Disposition
{
    /// <summary>
    /// Values of the article's stock keeping (AutoDispoItem.Lagerfuehrung): -1 kept in stock, 0 bought
    /// or made on demand only.
    /// </summary>
    public static class Lagerfuehrung
    {
        public const short Lagergefuehrt = -1;
        public const short OnDemand = 0;
    }
}
