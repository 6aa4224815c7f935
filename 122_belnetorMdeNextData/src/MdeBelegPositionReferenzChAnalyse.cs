using System;
using belnetor.Extensions.Data;
using Newtonsoft.Json;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// One analysis value of one batch. Type says which group of value columns applies: text,
    /// numeric or date.
    /// </summary>
    [SqlTableInstruction("abaMdeBelegePositionenReferenzChAnalysen")]
    public class MdeBelegPositionReferenzChAnalyse
    {
        #region Business Members
        [SqlIgnoreProperty]
        public AnalysenMerkmaleItem MerkmalItem { get; set; }
        #endregion

        #region Table Members
        #region Column Properties
        /// <summary>
        /// Key values and AnalyseID are assigned by MdeBelegPositionReferenz.UpdateKeys from the
        /// owning reference line and batch; AnalyseID counts from 1 within each batch.
        /// </summary>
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
        /// Datensatz-ID
        /// </summary>
        [Key]
        public int AnalyseID { get; set; }

        /// <summary>
        /// Key-Feld, identifiziert ein Merkmal.
        /// 0 = Chargen-Merkmal aka Zugangsmerkmal
        /// 1-n = Komponenten-Analyse-Merkmal aka Spezialfall = Komponenten-Analyse "soll"-Werte, die bei Vorgabe als Komponentenziel sofort angezeigt werden können. Die Spalten MDEBELPOSANA.SOLLWERT... werden gesetzt.
        /// </summary>
        public int MerkmalID { get; set; }

        /// <summary>
        /// Datentyp (0 = unbekannt, 1 = string, 2 = numeric, 3 = datum)
        /// </summary>
        public short? Type { get; set; }

        /// <summary>
        /// Soll Numerisch
        /// </summary>
        public decimal? SollwertNum { get; set; }

        /// <summary>
        /// Toleranz minimum Numerisch
        /// </summary>
        public decimal? ToleranzAbsolutMinNum { get; set; }

        /// <summary>
        /// Toleranz maximum Numerisch
        /// </summary>
        public decimal? ToleranzAbsolutMaxNum { get; set; }

        /// <summary>
        /// Ist Numerisch
        /// </summary>
        public decimal? IstwertNum { get; set; }

        /// <summary>
        /// Soll alphanumerisch
        /// </summary>
        public string SollwertText { get; set; }

        /// <summary>
        /// Toleranz minimum alphanumerisch
        /// </summary>
        public string ToleranzAbsolutMinText { get; set; }

        /// <summary>
        /// Toleranz maximum alphanumerisch
        /// </summary>
        public string ToleranzAbsolutMaxText { get; set; }

        /// <summary>
        /// Ist-wert alphanumerisch
        /// </summary>
        public string IstwertText { get; set; }

        /// <summary>
        /// Soll Datum
        /// </summary>
        public DateTime? SollwertDate { get; set; }

        /// <summary>
        /// Toleranz minimum Datum
        /// </summary>
        public DateTime? ToleranzAbsolutMinDate { get; set; }

        /// <summary>
        /// Toleranz maximum Datum
        /// </summary>
        public DateTime? ToleranzAbsolutMaxDate { get; set; }

        /// <summary>
        /// Ist Datum
        /// </summary>
        public DateTime? IstwertDate { get; set; }

        /// <summary>
        /// Bemerkung
        /// </summary>
        public string Bemerkungen { get; set; }

        /// <summary>
        /// Bearbeiter
        /// </summary>
        public string Bearbeiter { get; set; }

        /// <summary>
        /// Datum
        /// </summary>
        public DateTime? Datum { get; set; }

        /// <summary>
        /// Aufsteigende Subposition im HEADER
        /// </summary>
        [Key]
        public int ReferenzBelPosStID { get; set; }
        #endregion
        #endregion

        /// <summary>
        /// Shallow copy; MerkmalItem is shared with the original.
        /// </summary>
        public MdeBelegPositionReferenzChAnalyse Clone()
        {
            return (MdeBelegPositionReferenzChAnalyse)MemberwiseClone();
        }
    }
}
