/*
 * Row of KHKEKVorgaenge keyed by VorID and Mandant with matchcode, recipient, two values, a
 * currency code and create and change dates; GGErfuellt gets a Boolean wrapper marked
 * SqlIgnoreProperty.
 */
using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [belnetor.Data.SqlTableInstructionAttribute("KHKEKVorgaenge")]
    public class EKVorgaengeItem
    {
		[belnetor.Data.KeyAttribute()]
		public Int32 VorID { get; set; }
		[belnetor.Data.KeyAttribute()]
		public Int16 Mandant { get; set; }

		public string Matchcode { get; set; }
        public string Empfaenger { get; set; }
        public decimal? Wert { get; set; }
        public decimal? WertEW { get; set; }
        public string WKz { get; set; }
        public short GGErfuellt { get; set; }
        [belnetor.Data.SqlIgnoreProperty()]
        public Boolean GGErfuelltBool
        {
            // True only when GGErfuellt is -1; setting true writes -1 and false writes 0, so a
            // stored 1 reads as false.
            get { return this.GGErfuellt == -1; }
            set { this.GGErfuellt = (value ? (short)-1 : (short)0); }
        }
        
        public DateTime? Erstanlage { get; set; }
        public DateTime? Aenderung { get; set; }

        public EKVorgaengeItem Clone()
        {
            return (EKVorgaengeItem)(this.MemberwiseClone());
        }
    }
}
