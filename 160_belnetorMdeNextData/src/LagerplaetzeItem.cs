/*
 * Holds one storage-location row with its dimensions, labels and two lock flags, plus an attached
 * storage place that is not mapped to a column. Each lock flag is stored as -1 for true and 0 for
 * false and has a boolean view over it. The Lagerplatz user-field name returned here matches the
 * table attribute.
 */
using belnetor.Data;

// ReSharper disable InconsistentNaming
#pragma warning disable CS8618

namespace belnetor.MdeNext.Data;

/// <summary>
/// Maps to ELBELORLagerplaetze; PlatzID plus Mandant form the key.
/// </summary>
[SqlTableInstruction(tableName: "ELBELORLagerplaetze", userFieldsClassName: "Lagerplatz")]
public class LagerplaetzeItem : UserDefinedFieldEntityBase
{
    /// <summary>
    /// Shallow copy: the Lagerort reference is shared, so changes to that object show up in both
    /// the clone and the original.
    /// </summary>
    public LagerplaetzeItem Clone()
    {
        return (LagerplaetzeItem) MemberwiseClone();
    }
    
    [SqlIgnoreProperty]
    public LagerorteItem? Lagerort { get; set; }
    public override string UserDefinedFieldsClassName => "Lagerplatz";

    [Key]
    public int PlatzID { get; set; }
    [Key]
    public short Mandant { get; set; }
    public string? Lagerkennung { get; set; }
    public int? Dimension1 { get; set; }
    public int? Dimension2 { get; set; }
    public int? Dimension3 { get; set; }
    public short? Dimensionsebene { get; set; }
    public string? Kurzbezeichnung { get; set; }
    public string? Platzbezeichnung { get; set; }
    public short IstGesperrt { get; set; }
    [SqlIgnoreProperty]
    public bool IstGesperrtBool
    {
        // Only -1 counts as true, so a stored 1 reads as false; the setter writes only -1 or 0.
        get => IstGesperrt == -1;
        set
        {
            if (value)
                IstGesperrt = -1;
            else
                IstGesperrt = 0;
        }
    }

    public short IstGesperrtInventur { get; set; }
    [SqlIgnoreProperty]
    public bool IstGesperrtInventurBool
    {
        // Same -1/0 encoding as IstGesperrtBool; this flag is separate from the general lock and
        // can be set on its own.
        get => IstGesperrtInventur == -1;
        set
        {
            if (value)
                IstGesperrtInventur = -1;
            else
                IstGesperrtInventur = 0;
        }
    }
}
