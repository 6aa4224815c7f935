/*
 * Maps one batch (Charge) with its quantity for a pallet position, keyed by client, shipping unit,
 * year, position StID and batch name.
 */
using System;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaPalettenPosChargen")]
    public class PalettenPosChargenItem
    {
        /// <summary>
        /// The expiry date and creation date are flagged SqlIgnoreProperty and exist only on the
        /// object.
        /// </summary>
        [SqlIgnoreProperty]
        public DateTime? Verfallsdatum {get; set;}

        [SqlIgnoreProperty]
        public DateTime? ErstelltDatum {get;set;}

        [Key] public short Mandant { get; set; }
        [Key] public long Versandeinheit { get; set; }
        [Key] public short Belegjahr { get; set; }
        [Key] public int StID { get; set; }
        [Key] public string Charge { get; set; }
        public decimal? Menge { get; set; }
        public System.Guid GUID { get; set; }
        public int? AnzeigeIndex { get; set; }
        public int? LfdNummerInCharge { get; set; }
        public int? LfdNummerInArtikelCharge { get; set; }

        public PalettenPosChargenItem Clone()
        {
            // SetMenge on PalettenPosItem clones these items before reusing them, so updating the
            // copy leaves the original object unchanged.
            return (PalettenPosChargenItem) this.MemberwiseClone();
        }
    }
}
