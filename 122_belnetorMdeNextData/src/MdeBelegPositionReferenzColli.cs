using belnetor.Extensions.Data;
using Newtonsoft.Json;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// One package of a reference line, not on a pallet. Key values and ReferenzColliID are
    /// assigned by MdeBelegPositionReferenz.UpdateKeys, counting from 1 in list order.
    /// </summary>
    [SqlTableInstruction("abaMdeBelegePositionenReferenzColli", "MDE-Belegposition-ReferenzColli")]
    public class MdeBelegPositionReferenzColli : UserDefinedFieldEntityBase
    {
        #region Table Members
        /// <summary>
        /// Collies referenzierender Teil-RM-Position
        /// </summary>
        [SqlIgnoreProperty]
        [JsonIgnore]
        public MdeBelegPositionReferenz Parent { get; set; }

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
        /// Ziel/Ausgangs-Belegposition (BelPosId)
        /// </summary>
        [Key]
        public int ReferenzBelPosID { get; set; }

        /// <summary>
        /// Aufsteigende Subposition im HEADER
        /// </summary>
        [Key]
        public int ReferenzBelPosStID { get; set; }

        /// <summary>
        /// Primary-Key-Feld
        /// </summary>
        [Key]
        public int ReferenzColliID { get; set; }

        /// <summary>
        /// Die Lade-Einheit/das Colli, die referenzierte Charge der Referenz-RM-Position bzw. referenz-Soll-Position
        /// </summary>
        public string ColliNr { get; set; }

        /// <summary>
        /// Menge des gescannten Artikels im Colli.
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

        public MdeBelegPositionReferenzColli Clone()
        {
            // Shallow copy; Parent is shared with the original.
            return (MdeBelegPositionReferenzColli)this.MemberwiseClone();
        }

        public override string UserDefinedFieldsClassName => "MDE-Belegposition-ReferenzColli";
    }
}
