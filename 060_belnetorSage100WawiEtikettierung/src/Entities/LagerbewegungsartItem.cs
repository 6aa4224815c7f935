/*
 * Describes a stock movement type by code and label, with two short flags for labelling and RFID
 * labelling.
 */
namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{
    public class LagerbewegungsartItem
    {
        public LagerbewegungsartItem()
        {
        }
        public string Bewegungsart { get; set; }
        public string Bezeichnung { get; set; }
        public short USER_MitEtikettierung { get; set; }
        public short USER_MitEtikettierungRFID { get; set; }
    }
}
