/*
 * Each cost flag has a bool twin marked SqlIgnoreProperty that converts in both directions.
 * Kostenart, Memo and PelriroVerbuchungsart are stored values with no conversion. Clone returns a
 * shallow copy.
 */
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// Row of ELBELORPpsStillstandsbegruendungen, keyed by Stillstandnummer and Mandant. Each cost flag
    /// is a short using -1 for true.
    /// </summary>
    [SqlTableInstruction("ELBELORPpsStillstandsbegruendungen")]
    public class PpsStillstandsbegruendungenItem
    {
        [Key]
        public string Stillstandnummer { get; set; }

        [Key]
        public short Mandant { get; set; }

        public string Bezeichnung { get; set; }

        public short IstMitarbeiter { get; set; }

        /// <summary>
        /// The getter is true only for exactly -1, and the setter writes -1 or 0. For example,
        /// IstMitarbeiter = 1 reads false, and setting true and then false leaves 0.
        /// </summary>
        [SqlIgnoreProperty]
        public bool IstMitarbeiterBool { get { return this.IstMitarbeiter == -1; } set { if (value) this.IstMitarbeiter = -1; else this.IstMitarbeiter = 0; } }

        public short IstNachkalkulation { get; set; }

        [SqlIgnoreProperty]
        public bool IstNachkalkulationBool { get { return this.IstNachkalkulation == -1; } set { if (value) this.IstNachkalkulation = -1; else this.IstNachkalkulation = 0; } }

        public short IstLohnkosten { get; set; }

        [SqlIgnoreProperty]
        public bool IstLohnkostenBool { get { return this.IstLohnkosten == -1; } set { if (value) this.IstLohnkosten = -1; else this.IstLohnkosten = 0; } }

        public short IstArbeitsplatzkosten { get; set; }

        [SqlIgnoreProperty]
        public bool IstArbeitsplatzkostenBool { get { return this.IstArbeitsplatzkosten == -1; } set { if (value) this.IstArbeitsplatzkosten = -1; else this.IstArbeitsplatzkosten = 0; } }

        public short IstZusatzkosten { get; set; }

        [SqlIgnoreProperty]
        public bool IstZusatzkostenBool { get { return this.IstZusatzkosten == -1; } set { if (value) this.IstZusatzkosten = -1; else this.IstZusatzkosten = 0; } }

        /// <summary>
        /// Plain short with no bool twin; it is not one of the -1 flags.
        /// </summary>
        public short Kostenart { get; set; }

        public string Memo { get; set; }

        /// <summary>
        /// This is an int, unlike the short flags, so it can hold values outside the short range.
        /// </summary>
        public int PelriroVerbuchungsart { get; set; }

        /// <summary>
        /// Shallow copy; only strings and value types are held, so the copy can be edited on its
        /// own.
        /// </summary>
        public PpsStillstandsbegruendungenItem Clone()
        {
            return (PpsStillstandsbegruendungenItem)this.MemberwiseClone();
        }
    }
}
