/*
 * Data holder that SqlTableInstruction ties to abaTransporteinheiten and keys by Mandant and
 * Transporteinheit. It records close, export and creation dates, the closing device, a target
 * storage place, a Kennzeichen and a driver.
 */
using belnetor.Extensions.Data;
using System;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaTransporteinheiten")]
    public class TransporteinheitenItem
    {
        [Key]
        public short Mandant { get; set; }

        [Key]
        public string Transporteinheit { get; set; }

        /// <summary>
        /// Nullable dates stay null until their step happens, which lets callers test HasValue
        /// instead of comparing with DateTime.MinValue.
        /// </summary>
        public DateTime? GeschlossenDatum { get; set; }

        public string GeschlossenGeraet { get; set; }

        public DateTime? ExportiertDatum { get; set; }

        public int? ZielLagerplatzID { get; set; }

        public string Kennzeichen { get; set; }

        public string Fahrer { get; set; }

        public DateTime? ErstelltDatum { get; set; }

        public TransporteinheitenItem Clone()
        {
            return (TransporteinheitenItem)this.MemberwiseClone();
        }
    }
}
