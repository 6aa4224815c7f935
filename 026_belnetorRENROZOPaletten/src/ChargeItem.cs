/*
 * Holds one charge with its quantity and display index; Clone returns a shallow copy.
 */
namespace belnetor.RENROZO.Paletten
{
    public class ChargeItem
    {
        public string Charge { get; set; }
        public decimal Menge { get; set; }
        public int AnzeigeIndex { get; set; }
        public ChargeItem Clone() => (ChargeItem)this.MemberwiseClone();
    }
}
