/*
 * Describes a row of ELBELORGruppen keyed by Typ, Gruppe, GruppeInt and Mandant, with Bezeichnung,
 * Tag and Memo. Its second table name and UserDefinedFieldsClassName are both Gruppe.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("ELBELORGruppen", "Gruppe")]
    public class GruppenItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "Gruppe";

        [Key]
        public int Typ { get; set; }
        [Key]
        public string Gruppe { get; set; }
        [Key]
        public int GruppeInt { get; set; }
        [Key]
        public short Mandant { get; set; }
        public string Bezeichnung { get; set; }
        public string Tag { get; set; }
        public string Memo { get; set; }

        /// <summary>
        /// base.MemberwiseClone makes the same shallow copy as the other Clone methods.
        /// </summary>
        public GruppenItem Clone() => (GruppenItem)base.MemberwiseClone();
    }
}
