/*
 * Data holder that SqlTableInstruction ties to ELBELORPpsArbeitsplaetze, with the second argument
 * "ArbeitsPlatz". It derives from UserDefinedFieldEntityBase and is keyed by Arbeitsplatznummer
 * and Mandant.
 */
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// Row of ELBELORPpsArbeitsplaetze with user-defined fields of the class "ArbeitsPlatz".
    /// </summary>
    [SqlTableInstruction("ELBELORPpsArbeitsplaetze", "ArbeitsPlatz")]
    public class PpsArbeitsplaetzeItem : UserDefinedFieldEntityBase
    {
        /// <summary>
        /// Must match the second SqlTableInstruction argument character for character, including
        /// the capital P.
        /// </summary>
        public override string UserDefinedFieldsClassName { get { return "ArbeitsPlatz"; } }

        [Key]
        public string Arbeitsplatznummer { get; set; }

        [Key]
        public short Mandant { get; set; }

        public string Bezeichnung1 { get; set; }

        public string Bezeichnung2 { get; set; }

        public string Matchcode { get; set; }

        /// <summary>
        /// A shallow copy that also includes the inherited base-class fields.
        /// </summary>
        public PpsArbeitsplaetzeItem Clone()
        {
            return (PpsArbeitsplaetzeItem)base.MemberwiseClone();
        }
    }
}
