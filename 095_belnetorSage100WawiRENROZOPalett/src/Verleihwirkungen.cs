// Own missing name of 095: the effects of a rental movement kind (abaVerleihbewegungsarten.Wirkung, a short in 135's
// Verleihbewegungsart), as 135's abaEnum.VerleihWirkung numbers them.
namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
    public static class Verleihwirkungen
    {
        public const short Keine = 0;
    }
}
