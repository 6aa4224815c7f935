/*
 * Entity for ELBELORChargen with user-defined fields, keyed by Mandant, Artikel, Charge and
 * AuspraegungID, with a Langtext, an optional Verfallsdatum and an optional abaFreigabeStatus.
 */
using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [belnetor.Data.SqlTableInstructionAttribute("ELBELORChargen", "Charge")]
    public class ChargenItem : belnetor.Data.UserDefinedFieldEntityBase
    {
		public override string UserDefinedFieldsClassName => "Charge";

		[belnetor.Data.KeyAttribute()]
        public short Mandant { get; set; }
		[belnetor.Data.KeyAttribute()]
		public string Artikel { get; set; } = "";
		[belnetor.Data.KeyAttribute()]
		public string Charge { get; set; } = "";

		public string Langtext { get; set; }
        public DateTime? Verfallsdatum { get; set; }
        /// <summary>
        /// AuspraegungID is a key part too, although it is declared after the non-key properties.
        /// </summary>
        [belnetor.Data.KeyAttribute()]
        public Int32 AuspraegungID { get; set; }
        public Int32? abaFreigabeStatus { get; set; }

        public ChargenItem Clone()
        {
            return (ChargenItem)(this.MemberwiseClone());
        }
    }
}
