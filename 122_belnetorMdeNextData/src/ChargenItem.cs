/*
 * Represents a row of ELBELORChargen keyed by Artikel, Charge, Mandant and AuspraegungID, with a
 * Langtext and nullable Verfallsdatum and abaFreigabeStatus columns.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;
using System;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("ELBELORChargen", "Charge")]
    public class ChargenItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "Charge";

        [Key]
        public string Artikel { get; set; }
        [Key]
        public string Charge { get; set; }
        [Key]
        public short Mandant { get; set; }
        public string Langtext { get; set; }
        public DateTime? Verfallsdatum { get; set; }
        [Key]
        public int AuspraegungID { get; set; }
        public int? abaFreigabeStatus { get; set; }

        /// <summary>
        /// Shallow copy; all properties are values or strings, so the copy is independent of the
        /// original.
        /// </summary>
        public ChargenItem Clone() => (ChargenItem)MemberwiseClone();
    }
}
