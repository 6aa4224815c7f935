using belnetor.Extensions.Data;
using Newtonsoft.Json;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// One package on a pallet of a reference line. Key values and MdeBelPosPalID come from the
    /// owning pallet via MdeBelegPositionReferenz.UpdateKeys.
    /// </summary>
    [SqlTableInstruction("abaMdeBelegePositionenReferenzPalColli", "MDE-BelegpositionPaletteColli")]
    /// <summary>
    /// Stellt das Colli einer gescannten, quell-Palette dar
    /// </summary>
    public class MdeBelegPositionReferenzPalColli : UserDefinedFieldEntityBase
    {
        #region Business Members
        [SqlIgnoreProperty]
        [JsonIgnore]
        public MdeBelegPositionReferenz Parent { get; set; }
        #endregion

        #region Columns
        #region Column Properties
        [Key]
        public short Mandant { get; set; }

        /// <summary>
        /// Kennung des Mobilen Datenerfassungsgerätes
        /// </summary>
        [Key]
        public string MachineID { get; set; }

        /// <summary>
        /// Aufsteigende SessionID, je MachineID (Tablet/Scanner)
        /// </summary>
        [Key]
        public int SessionID { get; set; }

        /// <summary>
        /// MDE-Beleg-Id (BelId)
        /// </summary>
        [Key]
        public long MdeBelID { get; set; }

        /// <summary>
        /// MDE-Belegposition-Position (BelPosId)
        /// </summary>
        [Key]
        public int MdeBelPosID { get; set; }

        /// <summary>
        /// MDE-Belegposition-Palette-Position (BelPosId)
        /// </summary>
        [Key]
        public int MdeBelPosPalID { get; set; }

        /// <summary>
        /// MDE-Belegposition-Palette-Colli-Position (BelPosId)
        /// </summary>
        [Key]
        public int MdeBelPosPalColliID { get; set; }

        /// <summary>
        /// Ziel/Ausgangs-Belegposition (BelPosId)
        /// </summary>
        [Key]
        public int ReferenzBelPosID { get; set; }

        /// <summary>
        /// Aufsteigende Subposition im HEADER, siehe auch: Wert -1 bei RM Sumpenposition!
        /// </summary>
        [Key]
        public int ReferenzBelPosStID { get; set; }

        /// <summary>
        /// Das Colli bzw. die Positionsplatte
        /// </summary>
        public string ColliNr { get; set; }
        /// <summary>
        /// PositionPlatte, PositionX and PositionY are plain columns and are never filled or
        /// checked by UpdateKeys.
        /// </summary>
        public string PositionPlatte { get; set; }

        public short PositionX { get; set; }
        public short PositionY { get; set; }

        /// <summary>
        /// Der Inhalt des Colli. Mengenbasiert, abgeleitet aus der Gewichtsinformation oder der Kartonmenge * Anzahl Versandeinheiten.
        /// MengenBasis ergibt sich aus Preisbasis...Artbasis.
        /// </summary>
        public decimal? Menge { get; set; }

        /// <summary>
        /// Gescannt mit der Versandeinheit.
        /// </summary>
        public long? GescanntMitVersandeinheit { get; set; }

        /// <summary>
        /// Gescannt mit dem Belegjahr.
        /// </summary>
        public short? GescanntMitBelegJahr { get; set; }
        #endregion
        #endregion

        public MdeBelegPositionReferenzPalColli Clone()
        {
            // Shallow copy; Parent is shared with the original.
            return (MdeBelegPositionReferenzPalColli)MemberwiseClone();
        }

        public override string UserDefinedFieldsClassName => "MDE-BelegpositionPaletteColli";
    }
}
