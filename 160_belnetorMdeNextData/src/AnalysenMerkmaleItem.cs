/*
 * Row of abaAnalysenMerkmale keyed by Mandant and MerkmalID; the short flags Nullable and Aktiv
 * each get a Boolean wrapper marked SqlIgnoreProperty that only reads and writes the short.
 */
using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [belnetor.Data.SqlTableInstructionAttribute("abaAnalysenMerkmale")]
    public class AnalysenMerkmaleItem
    {
		[belnetor.Data.KeyAttribute()]
		public Int16 Mandant { get; set; }
		[belnetor.Data.KeyAttribute()]
		public Int32 MerkmalID { get; set; }

		public string Bezeichnung { get; set; }
        public Int16? Nks { get; set; }
        public Int16? Type { get; set; }
        public int? Size { get; set; }
        public short? ComboBoxMode { get; set; }
        public string ComboBoxSource { get; set; }
        public short Nullable { get; set; }
        [belnetor.Data.SqlIgnoreProperty()]
        public Boolean NullableBool
        {
            // Only -1 reads as true, so 0, 1 or any other value reads false; the setter writes -1
            // for true and 0 for false.
            get { return this.Nullable == -1; }
            set { this.Nullable = (value ? (short)-1 : (short)0); }
        }
        
        public short Aktiv { get; set; }
        [belnetor.Data.SqlIgnoreProperty()]
        public Boolean AktivBool
        {
            // Same -1/0 rule as NullableBool.
            get { return this.Aktiv == -1; }
            set { this.Aktiv = (value ? (short)-1 : (short)0); }
        }

        public AnalysenMerkmaleItem Clone()
        {
            return (AnalysenMerkmaleItem)(this.MemberwiseClone());
        }
    }
}
