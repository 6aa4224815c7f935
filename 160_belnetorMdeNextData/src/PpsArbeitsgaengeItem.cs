/*
 * Row type for ELBELORPpsArbeitsgaenge, keyed by Arbeitsgangnummer and Mandant. Most columns are
 * nullable, so an unset value stays null rather than zero. Many time values come as a decimal plus
 * a matching text property, and this class keeps each pair separate without linking them.
 * AktivBool maps the short Aktiv column to a bool.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data;

/// <summary>
/// Tabelleninhalt der Table [ELBELORPpsArbeitsgaenge]
/// </summary>
[SqlTableInstruction(tableName: "ELBELORPpsArbeitsgaenge")]
public class PpsArbeitsgaengeItem
{
    #region Properties

    
    [Key]
    public string Arbeitsgangnummer { get; set; } = "";
    
    [Key]
    public short Mandant { get; set; }
    
    public string? Bezeichnung1 { get; set; }
    
    public string? Bezeichnung2 { get; set; }
    
    public string? Matchcode { get; set; }
    
    public string? Memo { get; set; }
    
    public string? Dimensionstext { get; set; }
    
    public string? Ruestzeittext { get; set; }
    
    public decimal? Ruestzeit { get; set; }
    
    public string? Stueckzeittext { get; set; }
    
    public decimal? Stueckzeit { get; set; }
    
    public decimal? Umrechnungsfaktor { get; set; }
    
    public string? TransportzeitFremdText { get; set; }
    
    public decimal? TransportzeitFremd { get; set; }
    
    public string? StueckzeitFremdText { get; set; }
    
    public decimal? StueckzeitFremd { get; set; }
    
    public string? Lieferant { get; set; }
    
    public string? Artikelnummer { get; set; }
    
    /// <summary>
    /// Non-nullable, so a new instance has 0 here rather than null.
    /// </summary>
    public int AuspraegungId { get; set; }
    
    public decimal? Planzeit { get; set; }
    
    public string? Planzeittext { get; set; }
    
    public string? Arbeitsplatznummer { get; set; }
    
    public decimal? Pufferzeit { get; set; }
    
    public string? Pufferzeittext { get; set; }
    
    public string? Ueberlappungzeittext { get; set; }
    
    public decimal? Ueberlappungzeit { get; set; }
    
    public decimal? Ueberlappungmenge { get; set; }
    
    public string? Ueberlappungtyp { get; set; }
    
    public decimal? Ueberlappungprozent { get; set; }   
    
    public string? AusfuehrungsArt { get; set; }
    
    public short? DefaultRessourceTyp { get; set; }
    
    public string? DefaultRessourceNummer { get; set; }
    
    public short Aktiv { get; set; }
    
    [SqlIgnoreProperty]
    public bool AktivBool 
    {
        // True only for exactly -1. The setter writes -1 or 0, so a stored 1 reads as false and
        // becomes 0 after AktivBool = AktivBool.
        get => Aktiv == -1;
        set
        {
            if (value)
                Aktiv = -1;
            else
                Aktiv = 0;
        }
    }

    #endregion


    #region implementisations

    public PpsArbeitsgaengeItem Clone()
    {
        return (PpsArbeitsgaengeItem) MemberwiseClone();
    }

    #endregion
}
