/*
 * Data holder that SqlTableInstruction ties to abaPalettenPosSerienNr. Five Key-marked values,
 * ending in Seriennummer, identify it, and it also carries a GUID and an optional Menge.
 */
using belnetor.Extensions.Data;
using System;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaPalettenPosSerienNr")]
    public class PalettenPosSerienNrItem
    {
        [Key]
        public short Mandant { get; set; }

        [Key]
        public long Versandeinheit { get; set; }

        [Key]
        public short Belegjahr { get; set; }

        [Key]
        public int StID { get; set; }

        [Key]
        public string Seriennummer { get; set; }

        /// <summary>
        /// Not Key-marked; a new instance holds Guid.Empty until this is set.
        /// </summary>
        public Guid GUID { get; set; }

        public decimal? Menge { get; set; }

        public PalettenPosSerienNrItem Clone()
        {
            return (PalettenPosSerienNrItem)this.MemberwiseClone();
        }
    }
}
