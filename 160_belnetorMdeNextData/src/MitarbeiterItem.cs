/*
 * Row type for the ELBELORMitarbeiter table, keyed by Nummer and Mandant. The short Aktiv column
 * is also exposed as a bool through AktivBool, and Clone gives a shallow copy.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data;

/// <summary>
/// Tabelleninhalt der Table [ELBELORMitarbeiter]
/// </summary>
[SqlTableInstruction(tableName: "ELBELORMitarbeiter", userFieldsClassName: "Mitarbeiter")]
public class MitarbeiterItem : UserDefinedFieldEntityBase
{
    /// <summary>
    /// Returns the same string that the attribute above passes as userFieldsClassName.
    /// </summary>
    public override string UserDefinedFieldsClassName => "Mitarbeiter";

    #region Properties

    
    [Key]
    public string Nummer { get; set; } = "";
    
    [Key]
    public short Mandant { get; set; }
    
    public string Gruppe { get; set; }
    
    public string Matchcode { get; set; } = "";
    
    public string UserName { get; set; }
    
    public short Aktiv { get; set; }
    
    [SqlIgnoreProperty]
    public bool AktivBool 
    {
        // Only -1 reads as true, so a stored 0, 1 or any other value reads as false.
        get => Aktiv == -1;
        set
        {
            if (value)
                Aktiv = -1;
            else
                Aktiv = 0;
        }
    }
    
    public string Kartennummer { get; set; }

    #endregion


    #region implementisations

    public MitarbeiterItem Clone()
    {
        return (MitarbeiterItem)this.MemberwiseClone();
    }

    #endregion
}
