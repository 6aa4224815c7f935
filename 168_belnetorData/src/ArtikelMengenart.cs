namespace belnetor.Data
{
    /// <summary>
    /// Quantity kind of an article (base, sales, packaging or stock unit).
    /// </summary>
    public enum ArtikelMengenart : short
    {
        Undefined = -1,
        Basismenge = 0,
        Verkaufsmenge = 1,
        Verpackungsmenge = 2,
        Verpackungseinheit = Verpackungsmenge,
        Lagermenge = 3
    }
}
