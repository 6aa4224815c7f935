/*
 * Holds a source and a target pallet position, each given by shipping unit, document year and
 * StID, for picking.
 */
namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
    public class PalettenKommissionierungMapping
    {
        public long SourceNve { get; set; }
        public short SourceBelegJahr { get; set; }
        public int SourceStId { get; set; }

        public long ZielNve { get; set; }
        public short ZielBelegJahr { get; set; }
        public int ZielStId { get; set; }
    }
}
