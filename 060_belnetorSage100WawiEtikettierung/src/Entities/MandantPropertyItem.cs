/*
 * Holds one property value of a client, with property number, year, client and partner.
 */
namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{
    public class MandantPropertyItem
    {
        public MandantPropertyItem()
        {
            // Jahr starts at 0 and PartnerId at "*", while Wert stays null until it is set.
            Jahr = 0;
            PartnerId = "*";
        }
        public int Eigenschaft { get; set; }

        public short Jahr { get; set; }
        public short Mandant { get; set; }
        public string Wert { get; set; }
        public string PartnerId { get; set; }
    }
}
