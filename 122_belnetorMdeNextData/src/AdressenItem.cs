/*
 * Maps one row of the ELBELORAdressen table, identified by Adresse together with Mandant, and
 * takes its user-defined field handling from the base class under the class name Adresse.
 */
namespace belnetor.Mde.Next.Data
{
    [belnetor.Extensions.Data.SqlTableInstruction("ELBELORAdressen", "Adresse")]
    public class AdressenItem : belnetor.Extensions.Data.UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "Adresse";

        [belnetor.Extensions.Data.Key]
        public int Adresse { get; set; }

        [belnetor.Extensions.Data.Key]
        public short Mandant { get; set; }

        public short? Kategorie { get; set; }

        /// <summary>
        /// MemberwiseClone makes a shallow copy, base-class fields included.
        /// </summary>
        public AdressenItem Clone()
        {
            return (AdressenItem)this.MemberwiseClone();
        }
    }
}
