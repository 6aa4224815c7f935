/*
 * Maps a row of abaAiSchema keyed by AiSchemaID, the same ID that AiSchemaDetailsItem rows hold as
 * part of their composite key.
 */
using System;

namespace belnetor.Mde.Next.Data
{
    [belnetor.Extensions.Data.SqlTableInstruction("abaAiSchema")]
    public class AiSchemaItem
    {

        [belnetor.Extensions.Data.Key]
        public int AiSchemaID { get; set; }

        public string Bezeichnung { get; set; }

        public Int16 IstStandard { get; set; }

        /// <summary>
        /// Shallow copy through MemberwiseClone.
        /// </summary>
        public AiSchemaItem Clone()
        {
            return (AiSchemaItem)this.MemberwiseClone();
        }
    }
}
