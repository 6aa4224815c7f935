/*
 * Maps a row of abaMdeBelegePositionenReferenzCollis. It is keyed by Mandant, MachineID,
 * SessionID, MdeBelID and MdeBelPosID plus three Referenz IDs, and it carries Charge,
 * Seriennummer, Versandeinheit, GRAI and a Menge that GetMengeBasis hands to MengenCalculator.
 */
using System.Collections.Generic;
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMdeBelegePositionenReferenzCollis")]
    public class MdeBelegPositionReferenzColli
    {
        [Key]
        public short Mandant { get; set; }
        [Key]
        public string MachineID { get; set; }
        [Key]
        public int SessionID { get; set; }
        [Key]
        public long MdeBelID { get; set; }
        [Key]
        public int MdeBelPosID { get; set; }
        [Key]
        public int ReferenzBelPosID { get; set; }
        [Key]
        public int ReferenzBelPosStID { get; set; }
        [Key]
        public int ReferenzColliID { get; set; }

        public string Charge { get; set; }
        public string Seriennummer { get; set; }
        public long? Versandeinheit { get; set; }
        public short? Belegjahr { get; set; }
        public int? StID { get; set; }
        public string GRAI { get; set; }
        public decimal? Menge { get; set; }
        /// <summary>
        /// Converts Menge with the given factor and number of decimal places through
        /// MengenCalculator.GetMengeBasis, passing 0 as the last argument.
        /// </summary>
        public decimal GetMengeBasis(decimal umrechnungsFaktor, short mengeBasisNks)
        {
            // A zero factor is replaced by 1 before the call, so with Menge 5 and factor 0 the
            // calculator receives 5 and 1.
            if (umrechnungsFaktor == decimal.Zero)
                umrechnungsFaktor = decimal.One;

            // GetValueOrDefault passes a null Menge as 0.
            return MengenCalculator.GetMengeBasis(Menge.GetValueOrDefault(), umrechnungsFaktor, mengeBasisNks, 0);
        }
        public MdeBelegPositionReferenzColli Clone() => (MdeBelegPositionReferenzColli)MemberwiseClone();
    }
}
