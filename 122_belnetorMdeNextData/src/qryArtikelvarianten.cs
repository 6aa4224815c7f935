/*
 * Defines the mapped article variant entity, whose user-defined fields are looked up as
 * "Artikelvarianten". It also defines an unmapped flat item that pairs the article number, variant
 * id, match code and variant text.
 */
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// Maps to ELBELORArtikelVarianten keyed by article, Mandant and variant id; AuspraegungText is
    /// display only and not persisted.
    /// </summary>
    [SqlTableInstruction("ELBELORArtikelVarianten", "Artikelvarianten")]
    public class ArtikelVariantenItem : UserDefinedFieldEntityBase
    {
        [SqlIgnoreProperty]
        public string AuspraegungText { get; set; }
        public override string UserDefinedFieldsClassName => "Artikelvarianten";
        [Key]
        public string Artikelnummer { get; set; }
        [Key]
        public short Mandant { get; set; }
        [Key]
        public int AuspraegungID { get; set; }
        public string EANNummer { get; set; }
        public decimal? Lagerbestand { get; set; }
        public decimal? LagerbestandOhneDispo { get; set; }
        public decimal? LagerbestandVerfuegbar { get; set; }

        /// <summary>
        /// Shallow MemberwiseClone copy, so any reference-typed members, including inherited ones,
        /// stay shared with the original.
        /// </summary>
        public ArtikelVariantenItem Clone()
        {
            return (ArtikelVariantenItem) MemberwiseClone();
        }

        
    }

    /// <summary>
    /// Carries no mapping attributes; a flat combination of article match code and variant text per
    /// article variant.
    /// </summary>
    public class ArtikelVariantFlatItem
    {
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string Matchcode { get; set; }
        public string AuspraegungText { get; set; }
    }
}
