/*
 * Maps a row of ELBELORMandanten keyed by Eigenschaft, Jahr, Mandant and PartnerId. It stores a
 * string Wert with optional Typ and Attribs and a non-nullable Cache flag.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("ELBELORMandanten", "Mandant")]
    public class MandantenItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "Mandant";
        [Key]
        public int Eigenschaft { get; set; }
        [Key]
        public short Jahr { get; set; }
        [Key]
        public short Mandant { get; set; }
        [Key]
        public string PartnerId { get; set; }
        public string Bezeichnung { get; set; }
        public string Wert { get; set; }
        public short? Typ { get; set; }
        public short Cache { get; set; }
        [SqlIgnoreProperty]
        public bool CacheBool
        {
            // Unlike EigenschaftenItem.CacheBool, this is not nullable: Cache starts at 0 and
            // reads false, and only -1 reads true.
            get => Cache == -1;
            set
            {
                if (value == true)
                    Cache = -1;
                else Cache = 0;
            }
        }

        public int? Attribs { get; set; }

        public MandantenItem Clone() => (MandantenItem)base.MemberwiseClone();
    }
}
