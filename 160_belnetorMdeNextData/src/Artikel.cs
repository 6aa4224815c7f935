/*
 * Holds one article row along with boolean views over its flag columns and attached child lists.
 * Several short columns store flags as -1 for true and 0 for false, and each paired ...Bool
 * property reads and writes that encoding. The variant and EAN lists are excluded from the table
 * mapping, start empty and are not filled by anything here. ArtikelPicturetem separately carries
 * one picture per Artikelnummer and AuspraegungId.
 */
using System.Text.Json.Serialization;
using belnetor.Data;
using Dapper;

#pragma warning disable CS8618

namespace belnetor.MdeNext.Data;

/// <summary>
/// Maps to the ELBELORArtikel table under the alias Artikel; Mandant plus Artikelnummer form the
/// composite key.
/// </summary>
[SqlTableInstruction(tableName: "ELBELORArtikel", userFieldsClassName: "Artikel")]
public class ArtikelItem : UserDefinedFieldEntityBase
{
    /// <summary>
    /// MemberwiseClone makes a shallow copy, so the clone shares the same Varianten and ArtikelEans
    /// list instances: adding to a clone's list also changes the original's list.
    /// </summary>
    public ArtikelItem Clone()
    {
        return (ArtikelItem) MemberwiseClone();
    }

    /// <summary>
    /// Returns the same name given as userFieldsClassName in the table attribute above.
    /// </summary>
    public override string UserDefinedFieldsClassName => "Artikel";

    [Key]
    public short Mandant { get; set; }

    [Key]
    public string Artikelnummer { get; set; } = "";

    public string? Bezeichnung1 { get; set; }
    public string? Bezeichnung2 { get; set; }
    public string? Matchcode { get; set; }
    public string? Artikelgruppe { get; set; }
    public string? Hersteller { get; set; }
    public string? HArtikelnummer { get; set; }

    public short? Nachweispflicht { get; set; }
    public string? Verkaufsmengeneinheit { get; set; }
    public short? DezimalstellenVK { get; set; }
    public decimal? UmrechnungsfaktorVK { get; set; }
    public string? VerpackungseinheitVK { get; set; }
    public decimal? UmrechnungsfaktorVPVK { get; set; }
    public string? Basismengeneinheit { get; set; }
    public short? DezimalstellenBasis { get; set; }
    public string? Lagermengeneinheit { get; set; }
    public short? DezimalstellenLager { get; set; }
    public decimal? UmrechnungsFaktorLME { get; set; }
    /// <summary>
    /// The raw short column; LagerfuehrungBool is the boolean view over it.
    /// </summary>
    public short Lagerfuehrung { get; set; }
    [SqlIgnoreProperty]
    public bool LagerfuehrungBool
    {
        // Only -1 counts as true, so a stored 1 or any other nonzero value reads as false; the
        // setter writes only -1 or 0.
        get => Lagerfuehrung == -1;
        set
        {
            if (value)
                Lagerfuehrung = -1;
            else
                Lagerfuehrung = 0;
        }
    }

    public short? Chargenpflicht { get; set; }
    public int? PlatzID { get; set; }
    public string? Variante { get; set; }
    public short Aktiv { get; set; }
    [SqlIgnoreProperty]
    public bool AktivBool
    {
        // Same -1/0 encoding as LagerfuehrungBool, with the same rule that only -1 reads as true.
        get => Aktiv == -1;
        set
        {
            if (value)
                Aktiv = -1;
            else
                Aktiv = 0;
        }
    }

    public short? Stuecklistentyp { get; set; }
    public short IstBestellartikel { get; set; }
    [SqlIgnoreProperty]
    public bool IstBestellartikelBool
    {
        // Same -1/0 encoding; a stored 1 would read as false here too.
        get => IstBestellartikel == -1;
        set
        {
            if (value)
                IstBestellartikel = -1;
            else
                IstBestellartikel = 0;
        }
    }
    public short IstVerkaufsartikel { get; set; }
    [SqlIgnoreProperty]
    public bool IstVerkaufsartikelBool
    {
        get => IstVerkaufsartikel == -1;
        set
        {
            if (value)
                IstVerkaufsartikel = -1;
            else
                IstVerkaufsartikel = 0;
        }
    }

    public short IstFertigungsartikel { get; set; }
    [SqlIgnoreProperty]
    public bool IstFertigungsartikelBool
    {
        get => IstFertigungsartikel == -1;
        set
        {
            if (value)
                IstFertigungsartikel = -1;
            else
                IstFertigungsartikel = 0;
        }
    }

    [SqlIgnoreProperty]
    public bool VersandeinheitenArtikelBool
    {
        get
        {
            // A missing user field, a null value and a null conversion result all give false; the
            // property is read-only.
            if (!this.UserDefinedFields.Contains("USER_IstPalettenArtikel"))
                return false;
            if (this.UserDefinedFields["USER_IstPalettenArtikel"].Value is null)
                return false;
            else
                return this.UserDefinedFields["USER_IstPalettenArtikel"].GetValue<bool>() ?? false;
        }
    }

    /// <summary>
    /// Nothing in this class fills the list; it starts empty so callers can add entries without a
    /// null check.
    /// </summary>
    [SqlIgnoreProperty]
    public List<ArtikelVariantenItem> Varianten { get; set; } = new();

    [SqlIgnoreProperty]
    public List<ArtikelEANItem> ArtikelEans { get; set; } = new();
    
}

/// <summary>
/// Bild holds the raw image bytes and may be null; Titel is optional.
/// </summary>
public class ArtikelPicturetem
{
    public string Artikelnummer { get; set; } = "";
    public int AuspraegungId { get; set; }
    public string? Titel { get; set; }
    public byte[]? Bild { get; set; }
}
