/*
 * Entity for KHKIVBelege with user-defined fields, keyed by Jahr, Mandant and ZaehllisteID, with a
 * Zaehlliste name, an optional Zaehldatum and an IstVerbucht flag wrapped as Boolean.
 */
using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [belnetor.Data.SqlTableInstructionAttribute("KHKIVBelege", "Inventur")]
    public class IVBelegeItem : belnetor.Data.UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "Inventur";

        /// <summary>
        /// Zaehlliste is not a key part; ZaehllisteID further down is.
        /// </summary>
        public string Zaehlliste { get; set; }

		[belnetor.Data.KeyAttribute()]
		public Int16 Jahr { get; set; }
		[belnetor.Data.KeyAttribute()]
		public Int16 Mandant { get; set; }

		public DateTime? Zaehldatum { get; set; }
        public Int16 IstVerbucht { get; set; }
        [belnetor.Data.SqlIgnoreProperty()]
        public Boolean IstVerbuchtBool
        {
            // Only -1 reads as true; the setter writes -1 or 0.
            get { return this.IstVerbucht == -1; }
            set { this.IstVerbucht = (value ? (short)-1 : (short)0); }
        }
        
        [belnetor.Data.KeyAttribute()]
        public Int32 ZaehllisteID { get; set; }

        public IVBelegeItem Clone()
        {
            return (IVBelegeItem)(this.MemberwiseClone());
        }
    }
}
