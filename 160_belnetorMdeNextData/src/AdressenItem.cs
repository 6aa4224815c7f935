/*
 * Entity for the ELBELORAdressen table with user-defined fields, keyed by Adresse and Mandant,
 * with an optional Kategorie; Clone returns a shallow MemberwiseClone copy.
 */
using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [belnetor.Data.SqlTableInstructionAttribute("ELBELORAdressen", "Adresse")]
    public class AdressenItem : belnetor.Data.UserDefinedFieldEntityBase
    {
        /// <summary>
        /// Returns "Adresse", the same string as the second argument of the table attribute.
        /// </summary>
        public override string UserDefinedFieldsClassName => "Adresse";

		[belnetor.Data.KeyAttribute()]
		public int Adresse { get; set; }
		[belnetor.Data.KeyAttribute()]
        public Int16 Mandant { get; set; }
        public Int16? Kategorie { get; set; }

        public AdressenItem Clone()
        {
            return (AdressenItem)(this.MemberwiseClone());
        }
    }
}
