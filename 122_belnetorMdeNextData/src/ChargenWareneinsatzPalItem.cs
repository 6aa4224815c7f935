/*
 * Maps a row of dalnoViaWareneinsatzPal keyed by Mandant, MachineID, WareneinsatzID,
 * Versandeinheit and Belegjahr. The first three match the key of ChargenWareneinsatzItem, and
 * Datum is the only non-key column.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;
using System;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("dalnoViaWareneinsatzPal")]
    public class ChargenWareneinsatzPalItem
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
        public DateTime? Datum { get; set; }

        public ChargenWareneinsatzPalItem Clone() => (ChargenWareneinsatzPalItem)MemberwiseClone();
    }
}
