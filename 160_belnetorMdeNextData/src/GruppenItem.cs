/*
 * Entity for ELBELORGruppen with user-defined fields, keyed by Typ, GruppeInt, Gruppe and Mandant,
 * so the key has both an integer and a string group part, plus Bezeichnung, Tag and Memo.
 */
using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [belnetor.Data.SqlTableInstructionAttribute("ELBELORGruppen", "Gruppe")]
    public class GruppenItem : belnetor.Data.UserDefinedFieldEntityBase
    {
        /// <summary>
        /// Returns "Gruppe", the second argument of the table attribute.
        /// </summary>
        public override string UserDefinedFieldsClassName => "Gruppe";

        [belnetor.Data.KeyAttribute()]
		public Int32 Typ { get; set; }
        [belnetor.Data.KeyAttribute()]
        public Int32 GruppeInt { get; set; }
        [belnetor.Data.KeyAttribute()]
        public string Gruppe { get; set; } = "";
		[belnetor.Data.KeyAttribute()]
		public Int16 Mandant { get; set; }

		public string Bezeichnung { get; set; }
        public string Tag { get; set; }
        public string Memo { get; set; }

        public GruppenItem Clone()
        {
            return (GruppenItem)(this.MemberwiseClone());
        }
    }
}
