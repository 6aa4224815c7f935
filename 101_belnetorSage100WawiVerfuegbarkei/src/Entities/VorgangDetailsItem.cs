/*
 * Holds ordered, cancelled and delivered quantities and derives the open ordered quantity from
 * them.
 */
namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Entities
{
    public class VorgangDetailsItem
    {
        public decimal Bestellt { get; set; }

        public decimal BestelltStorno { get; set; }

        public decimal Geliefert { get; set; }

        public decimal GeliefertStorno { get; set; }

        public decimal BestelltOffen
        {
            get
            {
                // For example, 10 ordered, 2 cancelled, 5 delivered and 1 reversed gives 10 - 2 -
                // (5 - 1) = 4.
                return Bestellt - BestelltStorno - (Geliefert - GeliefertStorno);
            }
        }
    }
}
