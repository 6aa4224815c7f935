/*
 * Data holder that SqlTableInstruction ties to ELBELORMitarbeiter, with the second attribute
 * argument "Mitarbeiter". It derives from UserDefinedFieldEntityBase and reports that same class
 * name through its override. Aktiv uses -1 for true, and Clone makes a shallow copy.
 */
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// Row of ELBELORMitarbeiter keyed by Nummer and Mandant, with user-defined fields of the class
    /// "Mitarbeiter".
    /// </summary>
    [SqlTableInstruction("ELBELORMitarbeiter", "Mitarbeiter")]
    public class MitarbeiterItem : UserDefinedFieldEntityBase
    {
        /// <summary>
        /// Returns the same literal as the second SqlTableInstruction argument, so the two must be
        /// changed together.
        /// </summary>
        public override string UserDefinedFieldsClassName { get { return "Mitarbeiter"; } }

        [Key]
        public string Nummer { get; set; }

        [Key]
        public short Mandant { get; set; }

        public string Matchcode { get; set; }

        public string Gruppe { get; set; }

        public string UserName { get; set; }

        public short Aktiv { get; set; }

        /// <summary>
        /// True only for exactly -1; the setter writes -1 or 0.
        /// </summary>
        [SqlIgnoreProperty]
        public bool AktivBool { get { return this.Aktiv == -1; } set { if (value) this.Aktiv = -1; else this.Aktiv = 0; } }

        public string Kartennummer { get; set; }

        /// <summary>
        /// MemberwiseClone also copies the fields inherited from UserDefinedFieldEntityBase, but
        /// only shallowly.
        /// </summary>
        public MitarbeiterItem Clone()
        {
            return (MitarbeiterItem)base.MemberwiseClone();
        }
    }
}
