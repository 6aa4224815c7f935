using belnetor.Extensions.Data;
using Newtonsoft.Json;
using System.Collections.Generic;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// The key columns together identify one load carrier of one captured document position on one
    /// device session; Typ is part of the key, so the same carrier code may exist once as pallet
    /// and once as package.
    /// </summary>
    [SqlTableInstruction("abaMdeBelegePositionenLadungstraeger", "MDE-Belegposition-Ladungstraeger")]
    public class MdeBelegPositionLadungstraeger : UserDefinedFieldEntityBase
    {
        [SqlIgnoreProperty]
        [JsonIgnore]
        public MdeBelegPosition Parent { get; set; }

        [SqlIgnoreProperty]
        public object ReferenceObject { get; set; }
        public override string UserDefinedFieldsClassName => $"MDE-Belegposition-Ladungstraeger";

        #region Column Properties
        [Key]
        public short Mandant { get; set; }

        [Key]
        public string MachineID { get; set; }

        [Key]
        public int SessionID { get; set; }

        [Key]
        public long MdeBelID { get; set; }

        [Key]
        public long MdeBelPosID { get; set; }


        /// <summary>
        /// Ladungsträger/Transporthilfsmittel 
        /// </summary>
        [Key]
        public string Ladungstraeger { get; set; }

        /// <summary>
        /// Bruttogewicht Ladungsträger/Transporthilfsmittel
        /// </summary>
        public decimal? Gewicht { get; set; }

        /// <summary>
        /// Ladungsträger ist der Haupt-Ladungsträger.
        /// </summary>
        public bool IstHauptLadungstraeger { get; set; }

        /// <summary>
        /// Typ (Palette,Colli)
        /// </summary>
        [Key]
        public short Typ { get; set; } = 0;

        /// <summary>
        /// Anzahl Lagen (Palette) bzw. Petling (Colli) des LTE.
        /// </summary>
        public int Anzahl { get; set; } = 0;
        #endregion

        #region Business Logic
        public MdeBelegPositionLadungstraeger Clone()
        {
            // Shallow copy: Parent and ReferenceObject are shared with the original; the copy gets
            // its own Parameters dictionary.
            var clone = (MdeBelegPositionLadungstraeger)MemberwiseClone();
            clone.Parameters = new Dictionary<string, object>(Parameters);
            return clone;
        }

        [SqlIgnoreProperty]
        public Dictionary<string, object> Parameters { get; private set; } = new Dictionary<string, object>();
        #endregion
    }
}
