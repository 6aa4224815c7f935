using belnetor.Data;

namespace belnetor.MdeNext.Data;
/// <summary>
/// Analysis result for one batch; AnalyseID and MdeBelPosChID are assigned from the owning
/// reference when keys are updated.
/// </summary>
[SqlTableInstruction("abaMdeBelegePositionenReferenzChAnalysen")]
public class MdeBelegPositionReferenzChAnalyse
{
    [SqlIgnoreProperty]
    public AnalysenMerkmaleItem MerkmalItem { get; set; }

    #region Keys

    /// <summary>
    ///  GwMdeBelegPositionenReferenzChAnalysenTableIDKey
    /// </summary>
    [Key]
    public short Mandant { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzChAnalysenTableIDKey
    /// </summary>
    [Key]
    public int SessionID { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzChAnalysenTableIDKey
    /// </summary>
    [Key]
    public long MdeBelID { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzChAnalysenTableIDKey
    /// </summary>
    [Key]
    public int MdeBelPosID { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzChAnalysenTableIDKey
    /// </summary>
    [Key]
    public int MdeBelPosChID { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzChAnalysenTableIDKey
    /// </summary>
    [Key]
    public int ReferenzBelPosID { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzChAnalysenTableIDKey
    /// </summary>
    [Key]
    public int AnalyseID { get; set; }
    #endregion

    #region Column Properties
    /// <summary>
    /// Values are kept in three parallel typed columns (number, text, date); which set applies
    /// depends on Type.
    /// </summary>
    public int MerkmalID { get; set; }

    public string? Bemerkungen { get; set; }
    public string? Bearbeiter { get; set; }
    public DateTime? Datum { get; set; }

    /// <summary>
    /// Part of the key, copied from the owning reference together with ReferenzBelPosID.
    /// </summary>
    [Key]
    public int ReferenzBelPosStID { get; set; } //1.4.1

    /// <summary>
    /// Metadaten, anhand der festgestellt wird, ob Werte direkt umgelegt oder per legacy geprüft werden müssen
    /// </summary>
    public short? Type { get; set; }

    /// <summary>
    /// Wert als Zahl
    /// </summary>
    public decimal? SollwertNum { get; set; }

    /// <summary>
    /// Wert als Zahl
    /// </summary>
    public decimal? ToleranzAbsolutMinNum { get; set; }

    /// <summary>
    /// Wert als Zahl
    /// </summary>
    public decimal? ToleranzAbsolutMaxNum { get; set; }

    /// <summary>
    /// Wert als Zahl
    /// </summary>
    public decimal? IstwertNum { get; set; }


    /// <summary>
    /// Wert als Text
    /// </summary>
    public string? SollwertText { get; set; }

    /// <summary>
    /// Wert als Text
    /// </summary>
    public string? ToleranzAbsolutMinText { get; set; }

    /// <summary>
    /// Wert als Text
    /// </summary>
    public string? ToleranzAbsolutMaxText { get; set; }

    /// <summary>
    /// Wert als Text
    /// </summary>
    public string? IstwertText { get; set; }


    /// <summary>
    /// Wert als Datum
    /// </summary>
    public DateTime? SollwertDate { get; set; }

    /// <summary>
    /// Wert als Datum
    /// </summary>
    public DateTime? ToleranzAbsolutMinDate { get; set; }

    /// <summary>
    /// Wert als Datum
    /// </summary>
    public DateTime? ToleranzAbsolutMaxDate { get; set; }

    /// <summary>
    /// Wert als Datum
    /// </summary>
    public DateTime? IstwertDate { get; set; }
    #endregion

    #region Not Mapped

    [Key]
    public string MachineID { get; set; } = "";

    #endregion

    /// <summary>
    /// Shallow copy; MerkmalItem is shared with the original.
    /// </summary>
    public MdeBelegPositionReferenzChAnalyse Clone()
    {
        return (MdeBelegPositionReferenzChAnalyse)this.MemberwiseClone();
    }
}
