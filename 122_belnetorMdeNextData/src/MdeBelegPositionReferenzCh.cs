using belnetor.Extensions.Data;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// One batch of a reference line. Key values and MdeBelPosChID are assigned by
    /// MdeBelegPositionReferenz.UpdateKeys.
    /// </summary>
    [SqlTableInstruction("abaMdeBelegePositionenReferenzCh")]
    public class MdeBelegPositionReferenzCh
    {
        #region Table Members
        /// <summary>
        /// The list is created on first access, so Analysen never returns null, even after null has
        /// been assigned to it.
        /// </summary>
        private List<MdeBelegPositionReferenzChAnalyse> _analysen = new List<MdeBelegPositionReferenzChAnalyse>();

        [SqlIgnoreProperty]
        [JsonIgnore]
        public MdeBelegPositionReferenz Parent { get; set; }

        /// <summary>
        /// Allfällige Collies referenzierender Teil-RM-Position.
        /// Wird zum Teil von Clients genutzt, um Rest-Mengen ausgelagerter Mengenkomponenten aufzunehmen.
        /// Nicht persistenter Wert.
        /// </summary>
        [SqlIgnoreProperty]
        [JsonIgnore]
        public List<MdeBelegPositionReferenzColli> Collies { get; set; } = new List<MdeBelegPositionReferenzColli>();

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
        /// MDE-Belegposition-CH-Position (BelPosId)
        /// </summary>
        [Key]
        public int MdeBelPosChID { get; set; }

        /// <summary>
        /// Ziel/Ausgangs-Belegposition (BelPosId)
        /// </summary>
        [Key]
        public int ReferenzBelPosID { get; set; }

        /// <summary>
        /// Chargenummer/Lotnummer
        /// </summary>
        public string Charge { get; set; }

        /// <summary>
        /// Menge bzw. Anzahl Artikel
        /// </summary>
        public decimal? Menge { get; set; }

        /// <summary>
        /// Frei verwendbare Mitteilung, z.B. Prüfinformation, technischer Hinweis oder ähnliches (Felder: MDEBELPOS.FEHLER, _BBA0BL, _BBAMDE_FEHLMELD)
        /// </summary>
        public string MdeFehler { get; set; }

        /// <summary>
        /// Fehlerbehaftetes Verfallsdatum-Feld
        /// </summary>
        public DateTime? Verfallsdatum { get; set; }

        /// <summary>
        /// Aufsteigende Subposition im HEADER
        /// </summary>
        [Key]
        public int ReferenzBelPosStID { get; set; }

        /// <summary>
        /// Selbst vergebene, abweichende Chargenummer des Komponentenanlieferanten.
        /// </summary>
        public string ChargeExtern { get; set; }
        #endregion

        /// <summary>
        /// Analysewerte der Charge
        /// </summary>
        [SqlIgnoreProperty]
        public List<MdeBelegPositionReferenzChAnalyse> Analysen
        {
            get { if (_analysen == null) _analysen = new List<MdeBelegPositionReferenzChAnalyse>(); return _analysen; }
            set { _analysen = value; }
        }
        #endregion

        public MdeBelegPositionReferenzCh Clone()
        {
            // Shallow copy: Analysen and Collies are shared with the original, so adding to the
            // copy's lists also changes the original's.
            return (MdeBelegPositionReferenzCh)MemberwiseClone();
        }
    }
}
