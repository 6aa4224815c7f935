/*
 * Holds one batch below a position reference, with its analyses and parcels kept in memory only.
 * Its key values and MdeBelPosChID are filled from the owning reference by
 * MdeBelegPositionReferenz.UpdateKeys.
 */
using belnetor.Data;
using System.Text.Json.Serialization;

namespace belnetor.MdeNext.Data;
[SqlTableInstruction("abaMdeBelegePositionenReferenzCh")]
public class MdeBelegPositionReferenzCh
{

    /// <summary>
    /// Back reference to the owning reference, excluded from both the table and the JSON output.
    /// </summary>
    [SqlIgnoreProperty]
    [JsonIgnore]
    public MdeBelegPositionReferenz Parent { get; set; }

    public MdeBelegPositionReferenzCh Clone()
    {
        // Memberwise copy: the clone shares the Analysen and Collies lists with this batch, so
        // editing either list changes both.
        return (MdeBelegPositionReferenzCh)this.MemberwiseClone();
    }
    #region Keys

    /// <summary>
    ///  GwMdeBelegPositionenReferenzChTableIDKey
    /// </summary>
    [Key]
    public short Mandant { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzChTableIDKey
    /// </summary>
    [Key]
    public int SessionID { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzChTableIDKey
    /// </summary>
    [Key]
    public long MdeBelID { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzChTableIDKey
    /// </summary>
    [Key]
    public int MdeBelPosID { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzChTableIDKey
    /// </summary>
    [Key]
    public int MdeBelPosChID { get; set; }

    /// <summary>
    ///  GwMdeBelegPositionenReferenzChTableIDKey
    /// </summary>
    [Key]
    public int ReferenzBelPosID { get; set; }
    #endregion

    #region Column Properties
    public decimal? Menge { get; set; }
    public string? MdeFehler { get; set; }
    public DateTime? Verfallsdatum { get; set; }

    [Key]
    public int ReferenzBelPosStID { get; set; } //1.4.1
    #endregion

    #region Not Mapped

    [SqlIgnoreProperty]
    public List<MdeBelegPositionReferenzChAnalyse> Analysen { get; set; } = new();

    /// <summary>
    /// Parcels are kept out of the JSON output as well as out of the table.
    /// </summary>
    [SqlIgnoreProperty]
    [JsonIgnore]
    public List<MdeBelegPositionReferenzColli> Collies { get; set; } = new();
    
    [Key]
    public string MachineID { get; set; } = "";
    /// <summary>
    /// Matched case-insensitively by MdeBelegPositionReferenz.SetMenge and used lowercased as a key
    /// in ToMengePosition.
    /// </summary>
    public string Charge { get; set; } = "";

    /// <summary>
    /// Chargenbezeichnung beim Geschäftspartner, wenn Kommischargennamen anders sind
    /// </summary>
    public string? ChargeExtern { get; set; }
    #endregion
}
