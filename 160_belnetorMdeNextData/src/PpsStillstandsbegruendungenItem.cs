/*
 * Row type for ELBELORPpsStillstandsbegruendungen, keyed by Stillstandnummer and Mandant. Its five
 * short flag columns are exposed as bool wrappers that read only -1 as true. Kostenart and
 * PelriroVerbuchungsart stay plain numbers without wrappers. Clone returns a shallow copy with no
 * shared mutable state.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data;

/// <summary>
/// Tabelleninhalt der Table [ELBELORPpsStillstandsbegruendungen]
/// </summary>
[SqlTableInstruction(tableName: "ELBELORPpsStillstandsbegruendungen")]
public class PpsStillstandsbegruendungenItem 
{
    #region Properties

    
    [Key]
    public string Stillstandnummer { get; set; } = "";
    
    [Key]
    public short Mandant { get; set; }
    
    public string? Bezeichnung { get; set; }
    
    public short IstMitarbeiter { get; set; }
    
    [SqlIgnoreProperty]
    public bool IstMitarbeiterBool 
    {
        // A stored 1 reads as false here. The setter writes -1 for true and 0 for false, replacing
        // the previous value.
        get => IstMitarbeiter == -1;
        set
        {
            if (value)
                IstMitarbeiter = -1;
            else
                IstMitarbeiter = 0;
        }
    }
    
    public short IstNachkalkulation { get; set; }
    
    [SqlIgnoreProperty]
    public bool IstNachkalkulationBool 
    {
        get => IstNachkalkulation == -1;
        set
        {
            if (value)
                IstNachkalkulation = -1;
            else
                IstNachkalkulation = 0;
        }
    }
    
    public short IstLohnkosten { get; set; }
    
    [SqlIgnoreProperty]
    public bool IstLohnkostenBool 
    {
        get => IstLohnkosten == -1;
        set
        {
            if (value)
                IstLohnkosten = -1;
            else
                IstLohnkosten = 0;
        }
    }
    
    public short IstArbeitsplatzkosten { get; set; }
    
    [SqlIgnoreProperty]
    public bool IstArbeitsplatzkostenBool 
    {
        // The cost flags are independent, and nothing here requires exactly one, or any, of them
        // to be set.
        get => IstArbeitsplatzkosten == -1;
        set
        {
            if (value)
                IstArbeitsplatzkosten = -1;
            else
                IstArbeitsplatzkosten = 0;
        }
    }
    
    public short IstZusatzkosten { get; set; }
    
    [SqlIgnoreProperty]
    public bool IstZusatzkostenBool 
    {
        get => IstZusatzkosten == -1;
        set
        {
            if (value)
                IstZusatzkosten = -1;
            else
                IstZusatzkosten = 0;
        }
    }
    
    /// <summary>
    /// A non-nullable short with no bool wrapper, so it reads 0 on a new instance.
    /// </summary>
    public short Kostenart { get; set; }
    
    public string? Memo { get; set; }
    
    /// <summary>
    /// A non-nullable int, so it reads 0 until assigned.
    /// </summary>
    public int PelriroVerbuchungsart { get; set; }
    

    #endregion


    #region implementisations

    public PpsStillstandsbegruendungenItem Clone()
    {
        return (PpsStillstandsbegruendungenItem) MemberwiseClone();
    }

    #endregion
}
