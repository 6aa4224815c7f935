/*
 * Chooses whether load-carrier counts are given per pallet or per layer.
 */
namespace belnetor.RENROZO.Paletten
{
    public enum LadungstraegerBerechnungsart
    {
        AnzahlProPalette = 0,
        AnzahlProLage = 1
    }
}
