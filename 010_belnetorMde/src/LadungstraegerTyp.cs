namespace belnetor.Mde
{
    /// <summary>
    /// Values of MdeBelegPositionLadungstraeger.Typ: 0 is the position's own load carrier (as the
    /// article's carriers, abaArtikelLadungstraeger.Typ = 0).
    /// </summary>
    public static class LadungstraegerTyp
    {
        public const short Ladungstraeger = 0;
    }
}
