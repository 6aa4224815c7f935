/*
 * Represents one batch (Charge) quantity on a pallet position, keyed by Mandant, Versandeinheit,
 * Belegjahr and StID. The base type holds the stored columns and a Parameters dictionary that is
 * kept out of SQL. The derived type adds numbering and display-order fields. Both provide a Clone
 * that copies the user-defined fields and the Parameters dictionary.
 */
using System.Collections.Generic;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Paletten
{
    public class PalettePosChargeItemBase : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "abaPalettePosCharge";

        public short Mandant { get; set; }
        public long Versandeinheit { get; set; }
        public short Belegjahr { get; set; }
        public int StID { get; set; }
        public string Charge { get; set; }
        public decimal Menge { get; set; }
        public byte[] Timestamp { get; set; }

        /// <summary>
        /// Shallow clone. Timestamp stays shared; UserDefinedFields and Parameters are copied.
        /// </summary>
        public PalettePosChargeItemBase Clone()
        {
            var clone = (PalettePosChargeItemBase)MemberwiseClone();
            clone.UserDefinedFields = UserDefinedFields.Clone();
            // The dictionary is new, but the objects stored as its values are the same instances
            // as in the original.
            clone.Parameters = new Dictionary<string, object>(Parameters);
            return clone;
        }

        [SqlIgnoreProperty]
        public Dictionary<string, object> Parameters { get; internal set; } = new Dictionary<string, object>();
    }

    public class PalettePosChargeItem : PalettePosChargeItemBase
    {
        public int AnzeigeIndex { get; set; }
        public int? LfdNummerInCharge { get; set; }
        public int? LfdNummerInArtikelCharge { get; set; }

        /// <summary>
        /// This hides the base Clone and only changes the return type. Called through a base-typed
        /// reference, the base Clone still returns a PalettePosChargeItem at runtime, because
        /// MemberwiseClone copies the runtime type, with the same field handling.
        /// </summary>
        public new PalettePosChargeItem Clone()
        {
            var clone = (PalettePosChargeItem)MemberwiseClone();
            clone.UserDefinedFields = UserDefinedFields.Clone();
            clone.Parameters = new Dictionary<string, object>(Parameters);
            return clone;
        }
    }
}
