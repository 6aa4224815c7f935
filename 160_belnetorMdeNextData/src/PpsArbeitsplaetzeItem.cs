/*
 * Row type for ELBELORPpsArbeitsplaetze, keyed by Arbeitsplatznummer and Mandant. It derives from
 * UserDefinedFieldEntityBase and names "ArbeitsPlatz" both in the attribute and in
 * UserDefinedFieldsClassName.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data;

/// <summary>
/// Tabelleninhalt der Table [ELBELORPpsArbeitsplaetze]
/// </summary>
[SqlTableInstruction(tableName: "ELBELORPpsArbeitsplaetze", userFieldsClassName: "ArbeitsPlatz")]
public class PpsArbeitsplaetzeItem : UserDefinedFieldEntityBase
{
    public override string UserDefinedFieldsClassName => "ArbeitsPlatz";

    #region Properties

    
    [Key]
    public string Arbeitsplatznummer { get; set; } = "";
    
    [Key]
    public short Mandant { get; set; }
    
    public string? Bezeichnung1 { get; set; }
    
    public string? Bezeichnung2 { get; set; }
    
    public string? Matchcode { get; set; }
    

    #endregion


    #region implementisations

    public PpsArbeitsplaetzeItem Clone()
    {
        // MemberwiseClone is shallow, so any reference-type fields inherited from the base class
        // end up shared by the original and the copy.
        return (PpsArbeitsplaetzeItem)base.MemberwiseClone();
    }

    #endregion
}
