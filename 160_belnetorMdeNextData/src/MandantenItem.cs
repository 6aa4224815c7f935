/*
 * Maps a row of ELBELORMandanten whose key combines Eigenschaft, PartnerId, Jahr and Mandant, so
 * one Eigenschaft can hold a separate Wert for each partner, year and Mandant. Cache keeps -1 or
 * 0, with CacheBool as its bool view, and Clone gives a shallow copy.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    /// <summary>
    /// Maps to ELBELORMandanten under user-defined-field class "Mandant", which must match the override
    /// below.
    /// </summary>
    [SqlTableInstruction(tableName: "ELBELORMandanten", "Mandant")]
    public class MandantenItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "Mandant";

        [Key]
        public int Eigenschaft { get; set; }
        [Key]
        public string PartnerId { get; set; } = "";
        [Key]
        public short Jahr { get; set; }
        [Key]
        public short Mandant { get; set; }
        
        public string? Bezeichnung { get; set; }
        
        public string? Wert { get; set; }
        
        public short? Typ { get; set; }
        
        public short Cache { get; set; }
        /// <summary>
        /// Only -1 reads as true, and assigning false stores 0.
        /// </summary>
        [SqlIgnoreProperty]
        public bool CacheBool { get => (Cache == -1); set {if (value == true) Cache = -1; else Cache = 0;}}
        
        public int? Attribs { get; set; }

        public MandantenItem Clone()
        {
            return (MandantenItem)MemberwiseClone();
        }
    }
}
