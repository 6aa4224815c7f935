/*
 * Maps a row of abaAiSchemaDetails, keyed jointly by AiSchemaID and the AI string, so one
 * AiSchemaID can appear on many detail rows, each with its own lengths, Typ and flags.
 */
using System;

namespace belnetor.Mde.Next.Data
{
    [belnetor.Extensions.Data.SqlTableInstruction("abaAiSchemaDetails")]
    public class AiSchemaDetailsItem
    {
        [belnetor.Extensions.Data.Key]
        public int AiSchemaID { get; set; }

        [belnetor.Extensions.Data.Key]
        public string AI { get; set; }

        public string Bezeichnung { get; set; }

        public string Kurzbezeichnung { get; set; }

        public int BezeichnerLaenge { get; set; }

        public int PlatzhalterLaenge { get; set; }

        public int AnbruchLaenge { get; set; }

        public int DatenLaenge { get; set; }

        public int Typ { get; set; }

        public Int16 VariableDatenLaenge { get; set; }

        /// <summary>
        /// Nullable, so a detail row may carry no HerkunftID at all.
        /// </summary>
        public int? HerkunftID { get; set; }

        /// <summary>
        /// Pflichtfeld, Aenderbar and Cache are Int16 columns, not bool, so callers test them as
        /// numbers.
        /// </summary>
        public Int16 Pflichtfeld { get; set; }

        public Int16 Aenderbar { get; set; }

        public Int16 Cache { get; set; }

        public string Format { get; set; }

        public AiSchemaDetailsItem Clone()
        {
            return (AiSchemaDetailsItem)this.MemberwiseClone();
        }
    }
}
