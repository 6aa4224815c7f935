/*
 * Row type for ELBELORPpsArtikelSplit, keyed by ArtikelnummerQuelle, Mandant, AuspraegungIDQuelle
 * and SplitIndex, so several rows with different SplitIndex values can share one Quelle pair.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data;

/// <summary>
/// Tabelleninhalt der Table [ELBELORPpsArtikelSplit]
/// </summary>
[SqlTableInstruction(tableName: "ELBELORPpsArtikelSplit")]
public class PpsArtikelSplitItem
{
    #region Properties

    
    [Key]
    public string ArtikelnummerQuelle { get; set; } = "";
    
    [Key]
    public short Mandant { get; set; }
    
    [Key]
    public int AuspraegungIDQuelle { get; set; }
    
    [Key]
    public short SplitIndex { get; set; }
    
    public string? ArtikelnummerSplit { get; set; }
    
    /// <summary>
    /// Nullable, unlike the key AuspraegungIDQuelle, so it is null when no split ID is stored.
    /// </summary>
    public int? AuspraegungIDSplit { get; set; }
    

    #endregion


    #region implementisations

    public PpsArtikelSplitItem Clone()
    {
        return (PpsArtikelSplitItem) MemberwiseClone();
    }

    #endregion
}
