/*
 * Row type for abaPalettenSperrgruende with a four-part key ending in Sperrgrund, plus nullable
 * text and date columns; Clone returns a shallow copy.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data;

/// <summary>
/// Tabelleninhalt der Table [abaPalettenSperrgruende]
/// </summary>
[SqlTableInstruction(tableName: "abaPalettenSperrgruende")]
public class PalettenSperrgruendeItem
{
    #region Properties

    
    [Key]
    public short Mandant { get; set; }
    
    [Key]
    public long Versandeinheit { get; set; }
    
    [Key]
    public short Belegjahr { get; set; }
    
    [Key]
    public int Sperrgrund { get; set; }
    
    public string? Bezeichnung { get; set; }
    
    /// <summary>
    /// A plain short with no bool wrapper in this class, unlike the flag columns of the other item
    /// types, so callers compare the raw value themselves.
    /// </summary>
    public short IstGesperrt { get; set; }
    
    public string? GesperrtBearbeiter { get; set; }
    
    public DateTime? GesperrtDatum { get; set; }
    
    public string? FreigabeBearbeiter { get; set; }
    
    public DateTime? FreigabeDatum { get; set; }
    
    public System.Guid RowGuid { get; set; }
    
    public string? Massnahme { get; set; }
    
    public string? Kommentar { get; set; }
    

    #endregion


    #region implementisations

    public PalettenSperrgruendeItem Clone()
    {
        return (PalettenSperrgruendeItem) MemberwiseClone();
    }

    #endregion
}
