/*
 * Row of abaAiSchema keyed by AiSchemaID, with a Bezeichnung and an IstStandard short flag; Clone
 * returns a shallow copy.
 */
using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [belnetor.Data.SqlTableInstructionAttribute("abaAiSchema")]
    public class AiSchemaItem
    {
		[belnetor.Data.KeyAttribute()]
		public Int32 AiSchemaID { get; set; }
		public string Bezeichnung { get; set; }
        public short IstStandard { get; set; }

        public AiSchemaItem Clone()
        {
            return (AiSchemaItem)(this.MemberwiseClone());
        }

    }
}
