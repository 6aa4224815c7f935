namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Values are explicit, so renumbering changes what any stored number means.
    /// </summary>
    public enum Ladungstraegertyp
    {
        Ladungstraeger = 0,
        Lagentrenner = 1
    }
}
