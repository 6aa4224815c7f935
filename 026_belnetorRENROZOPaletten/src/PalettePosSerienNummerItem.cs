/*
 * Represents one serial number recorded on a pallet position, keyed by Mandant, Versandeinheit,
 * Belegjahr and StID. It carries user-defined fields and a Parameters dictionary that is kept out
 * of SQL. Clone gives the copy its own field set and its own dictionary.
 */
using belnetor.Shared.Data;
using System.Collections.Generic;

namespace belnetor.RENROZO.Paletten
{
    public class PalettePosSerienNummerItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "abaPalettePosSerienNr";

        public short Mandant { get; set; }
        public long Versandeinheit { get; set; }
        public short Belegjahr { get; set; }
        public int StID { get; set; }
        public string Seriennummer { get; set; }
        public byte[] Timestamp { get; set; }

        /// <summary>
        /// MemberwiseClone is shallow. Timestamp is shared with the original; UserDefinedFields and
        /// the Parameters dictionary are copied.
        /// </summary>
        public PalettePosSerienNummerItem Clone()
        {
            var clone = (PalettePosSerienNummerItem)MemberwiseClone();
            clone.UserDefinedFields = UserDefinedFields.Clone();
            // The dictionary is new, but its values are the same object instances as in the
            // original.
            clone.Parameters = new Dictionary<string, object>(Parameters);
            return clone;
        }

        /// <summary>
        /// The setter is private, so outside code can change the dictionary's contents but cannot
        /// replace the dictionary itself. Only code in this class, as in Clone, assigns it.
        /// </summary>
        [SqlIgnoreProperty]
        public Dictionary<string, object> Parameters { get; private set; } = new Dictionary<string, object>();
    }
}
