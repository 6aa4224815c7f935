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
        /// MemberwiseClone is shallow. Timestamp and the Parameters dictionary are shared with the
        /// original, and only UserDefinedFields is replaced by the result of its own Clone.
        /// </summary>
        public PalettePosSerienNummerItem Clone()
        {
            var clone = (PalettePosSerienNummerItem)MemberwiseClone();
            clone.UserDefinedFields = UserDefinedFields.Clone();
            return clone;
        }

        [SqlIgnoreProperty]
        public Dictionary<string, object> Parameters { get; } = new Dictionary<string, object>();
    }
}
