/*
 * Represents one row of an article's variant table, keyed by Mandant, Artikelnummer and
 * AuspraegungID, with the variant's EAN and three stock figures.
 */
using belnetor.Data;
using Dapper;

#pragma warning disable CS8618

// ReSharper disable InconsistentNaming

namespace belnetor.MdeNext.Data;

[SqlTableInstruction(tableName: "ELBELORArtikelVarianten", userFieldsClassName: "Artikelvarianten")]
public class ArtikelVariantenItem : UserDefinedFieldEntityBase
{
    /// <summary>
    /// Shallow copy; every field is a value type or a string, so the copy and the original can be
    /// changed independently.
    /// </summary>
    public ArtikelVariantenItem Clone()
    {
        return (ArtikelVariantenItem) MemberwiseClone();
    }
    
    /// <summary>
    /// Not mapped to a column; it has to be set separately from the row data.
    /// </summary>
    [SqlIgnoreProperty]
    public string? AuspraegungText { get; set; }
        
    public override string UserDefinedFieldsClassName => "Artikelvarianten";

    [Key]
    public short Mandant { get; set; }
    [Key]
    public string Artikelnummer { get; set; } = "";
    [Key]
    public int AuspraegungID { get; set; }
    public string? EANNummer { get; set; }
    public decimal? Lagerbestand { get; set; }
    public decimal? LagerbestandOhneDispo { get; set; }
    public decimal? LagerbestandVerfuegbar { get; set; }
}
