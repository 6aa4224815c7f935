/*
 * Represents an article row mapped to its table through the attribute-driven SQL mapping, with
 * user-defined fields inherited from the base class. Several flags are stored as shorts, and the
 * matching ...Bool properties translate them to bool and back while being skipped by the mapping.
 * The variant and EAN lists live only in memory and start empty. Clone gives a shallow copy.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// Maps to table ELBELORArtikel; Artikelnummer and Mandant together form the key.
    /// </summary>
    [SqlTableInstruction("ELBELORArtikel", "Artikel")]
    public class ArtikelItem : UserDefinedFieldEntityBase
    {
        [Key]
        public string Artikelnummer { get; set; }
        [Key]
        public short Mandant { get; set; }
        
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public string Matchcode { get; set; }
        public string Artikelgruppe { get; set; }
        public string Hersteller { get; set; }
        public string HArtikelnummer { get; set; }
        public short? Nachweispflicht { get; set; }
        public string Verkaufsmengeneinheit { get; set; }
        public short? DezimalstellenVK { get; set; }
        public decimal? UmrechnungsfaktorVK { get; set; }
        public string VerpackungseinheitVK { get; set; }
        public decimal? UmrechnungsfaktorVPVK { get; set; }
        public string Basismengeneinheit { get; set; }
        public short? DezimalstellenBasis { get; set; }
        public string Lagermengeneinheit { get; set; }
        public short? DezimalstellenLager { get; set; }
        public decimal? UmrechnungsFaktorLME { get; set; }
        public short Lagerfuehrung { get; set; }

        /// <summary>
        /// Only -1 reads as true, so any other stored value, including 1, reads as false. Setting
        /// writes -1 or 0. The other ...Bool properties below follow the same rule.
        /// </summary>
        [SqlIgnoreProperty]
        public bool LagerfuehrungBool
        {
            get => Lagerfuehrung == -1;
            set => Lagerfuehrung = value ? (short)-1 : (short)0;
        }

        public short? Chargenpflicht { get; set; }
        public int? PlatzID { get; set; }
        public string Variante { get; set; }
        public string Memo { get; set; }
        public short Aktiv { get; set; }
        public short? Stuecklistentyp { get; set; }
        public short IstBestellartikel { get; set; }
        
        [SqlIgnoreProperty]
        public bool IstBestellartikelBool
        {
            get => IstBestellartikel == -1;
            set => IstBestellartikel = value ? (short)-1 : (short)0;
        }

        public short IstVerkaufsartikel { get; set; }

        [SqlIgnoreProperty]
        public bool IstVerkaufsartikelBool
        {
            get => IstVerkaufsartikel == -1;
            set => IstVerkaufsartikel = value ? (short)-1 : (short)0;
        }

        public short IstFertigungsartikel { get; set; }

        [SqlIgnoreProperty]
        public bool IstFertigungsartikelBool
        {
            get => IstFertigungsartikel == -1;
            set => IstFertigungsartikel = value ? (short)-1 : (short)0;
        }

        /// <summary>
        /// Returns "Artikel", the same name the table attribute gives as its second argument.
        /// </summary>
        public override string UserDefinedFieldsClassName => "Artikel";

        /// <summary>
        /// True only when the user-defined field USER_IstPalettenArtikel exists, its value is
        /// non-null and that value converts to true. A missing field, a null value or a conversion
        /// yielding null all give false. Both checks come before GetValue so it isn't called on an
        /// absent field.
        /// </summary>
        [SqlIgnoreProperty]
        public bool VersandeinheitenArtikelBool
        {
            get
            {
                if (!UserDefinedFields.Contains("USER_IstPalettenArtikel"))
                    return false;

                return UserDefinedFields["USER_IstPalettenArtikel"].Value != null && UserDefinedFields["USER_IstPalettenArtikel"].GetValue<bool>().GetValueOrDefault();
            }
        }

        /// <summary>
        /// Not a column. It is initialised empty so a new instance never holds null here, though
        /// the setter can still assign null.
        /// </summary>
        [SqlIgnoreProperty]
        public List<ArtikelVariantenItem> Varianten { get; set; } = new List<ArtikelVariantenItem>();

        [SqlIgnoreProperty]
        public List<ArtikelEANItem> ArtikelEans { get; set; } = new List<ArtikelEANItem>();

        /// <summary>
        /// MemberwiseClone copies references, so the clone shares the Varianten and ArtikelEans
        /// lists and any other reference-typed members with the original. Adding to a list on one
        /// instance shows on the other.
        /// </summary>
        public ArtikelItem Clone()
        {
            return (ArtikelItem)MemberwiseClone();
        }
    }
}
