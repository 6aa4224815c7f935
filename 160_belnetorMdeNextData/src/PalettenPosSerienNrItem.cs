/*
 * Row type for abaPalettenPosSerienNr, keyed by the five properties from Mandant through StID,
 * holding only plain data and a Clone method.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data;

/// <summary>
/// Tabelleninhalt der Table [abaPalettenPosSerienNr]
/// </summary>
[SqlTableInstruction(tableName: "abaPalettenPosSerienNr")]
public class PalettenPosSerienNrItem 
{
    #region Properties

    
    [Key]
    public short Mandant { get; set; }
    
    [Key]
    public long Versandeinheit { get; set; }
    
    [Key]
    public short Belegjahr { get; set; }
    
    [Key]
    public string Seriennummer { get; set; } = "";
    
    [Key]
    public int StID { get; set; }
    
    public System.Guid GUID { get; set; }
    
    public decimal? Menge { get; set; }
    

    #endregion


    #region implementisations

    public PalettenPosSerienNrItem Clone()
    {
        // Every property is a value type or an immutable string, so this shallow copy shares no
        // mutable state with the original.
        return (PalettenPosSerienNrItem) MemberwiseClone();
    }

    #endregion
}
