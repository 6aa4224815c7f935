/*
 * Short-backed codes that pick how pallet PPS feedback is processed, from none to whole.
 */
namespace belnetor.RENROZO.Paletten
{
    public enum PalVerarbeitenPpsRueckmeldungen : short
    {
        KeineRueckmeldung = 0,
        Reuckmeldung = 1,
        GesamtOhneUnterbaugruppen = 2,
        GesamtMitUnterbaugruppen = 3
    }
}
