/*
 * Row of abaAiSchemaDetails keyed by AiSchemaID together with the AI string, describing one entry
 * through names, several length fields, type, format and short flag fields; Clone returns a
 * shallow MemberwiseClone copy.
 */
using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [belnetor.Data.SqlTableInstructionAttribute("abaAiSchemaDetails")]
    public class AiSchemaDetailsItem
    {

		[belnetor.Data.KeyAttribute()]
		public Int32 AiSchemaID { get; set; }
		/// <summary>
		/// AI starts as an empty string, so the key part is not null on a new instance unless set
		/// to null.
		/// </summary>
		[belnetor.Data.KeyAttribute()]
		public string AI { get; set; } = "";

		public string Bezeichnung { get; set; }
        public string Kurzbezeichnung { get; set; }
        public Int32 BezeichnerLaenge { get; set; }
        public Int32 PlatzhalterLaenge { get; set; }
        public Int32 AnbruchLaenge { get; set; }
        public Int32 DatenLaenge { get; set; }
        public Int32 Typ { get; set; }
        public Int16 VariableDatenLaenge { get; set; }
        /// <summary>
        /// Nullable, so an entry may have no HerkunftID; it has the same type as
        /// AiSchemaDetailsHerkunftItem.HerkunftID.
        /// </summary>
        public Int32? HerkunftID { get; set; }
        public Int16 Pflichtfeld { get; set; }
        public Int16 Aenderbar { get; set; }
        
        public Int16 Cache { get; set; }
        public string Format { get; set; }

        public AiSchemaDetailsItem Clone()
        {
            return (AiSchemaDetailsItem)(this.MemberwiseClone());
        }
    }
}
