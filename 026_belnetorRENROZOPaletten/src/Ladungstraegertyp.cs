namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Values are explicit, so renumbering changes what any stored number means.
    /// </summary>
    public enum Ladungstraegertyp
    {
        Ladungstraeger = 0,
        Lagentrenner = 1,
        // name of 094 (applicator import): a plain load carrier
        Typ1_Normal = Ladungstraeger,
        // name of 078
        Allgemein = Ladungstraeger,
        // name of 097: the layer sheets between the layers of a pallet
        Lagenlader = Lagentrenner,
        // name of 020 (weights of a document's pallets)
        Palette = Ladungstraeger
    }
}
