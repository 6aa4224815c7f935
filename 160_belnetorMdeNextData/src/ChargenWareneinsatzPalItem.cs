/*
 * Row of dalnoViaWareneinsatzPal keyed by MachineID, Mandant, WareneinsatzID, Versandeinheit and
 * Belegjahr; the first three have the same names and types as the key of ChargenWareneinsatzItem,
 * and the row adds an optional Datum.
 */
using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [belnetor.Data.SqlTableInstructionAttribute("dalnoViaWareneinsatzPal")]
    public class ChargenWareneinsatzPalItem
    {
		[belnetor.Data.KeyAttribute()]
		public string MachineID { get; set; } = "";
		[belnetor.Data.KeyAttribute()]
		public Int16 Mandant { get; set; }
		[belnetor.Data.KeyAttribute()]
		public Int32 WareneinsatzID { get; set; }
		[belnetor.Data.KeyAttribute()]
		public Int64 Versandeinheit { get; set; }
		[belnetor.Data.KeyAttribute()]
		public Int16 Belegjahr { get; set; }

		public DateTime? Datum { get; set; }

        public ChargenWareneinsatzPalItem Clone()
        {
            return (ChargenWareneinsatzPalItem)(this.MemberwiseClone());
        }
    }
}
