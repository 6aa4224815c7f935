/*
 * Row of abaAiSchemaDetailsHerkunft keyed by HerkunftID, holding a Typ number and a Wert string;
 * Clone returns a shallow MemberwiseClone copy.
 */
using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [belnetor.Data.SqlTableInstructionAttribute("abaAiSchemaDetailsHerkunft")]
    public class AiSchemaDetailsHerkunftItem
    {
		[belnetor.Data.KeyAttribute()]
		public Int32 HerkunftID { get; set; }
        public Int32 Typ { get; set; }
        public string Wert { get; set; }

        public AiSchemaDetailsHerkunftItem Clone()
        {
            return (AiSchemaDetailsHerkunftItem)(this.MemberwiseClone());
        }

    }
}
