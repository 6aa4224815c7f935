/*
 * Data holder that SqlTableInstruction ties to abaSeriennummernWareneinsatzPal, keyed by Mandant,
 * MachineID and WareneinsatzID. Versandeinheit and Belegjahr are also part of that key.
 */
using belnetor.Extensions.Data;
using System;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaSeriennummernWareneinsatzPal")]
    public class SeriennummernWareneinsatzPalItem 
    {
        [Key]
        public short Mandant { get; set; }

        [Key]
        public string MachineID { get; set; }

        [Key]
        public int WareneinsatzID { get; set; }

        [Key]
        public long Versandeinheit { get; set; }

        [Key]
        public short Belegjahr { get; set; }

        /// <summary>
        /// Datum is the only value that is not part of the key. Because it is not nullable, it
        /// defaults to DateTime.MinValue.
        /// </summary>
        public DateTime Datum { get; set; }

        public SeriennummernWareneinsatzPalItem Clone()
        {
            return (SeriennummernWareneinsatzPalItem)this.MemberwiseClone();
        }
    }
}
