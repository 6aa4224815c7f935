/*
 * Data holder that SqlTableInstruction ties to abaMdePruefungen and keys by PruefID. Its flags are
 * stored as shorts in which -1 means true. Each flag has a bool twin marked SqlIgnoreProperty that
 * reads and writes the short. Clone returns a shallow copy.
 */
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMdePruefungen")]
    public class MdePruefungenItem
    {
        [Key]
        public int PruefID { get; set; }

        public string PruefBezeichnung { get; set; }

        public int AnzeigeIndex { get; set; }

        public string BelegKennzeichen { get; set; }

        public short IstEinkauf { get; set; }

        /// <summary>
        /// The getter is true only for exactly -1, so a stored 1 reads false. The setter writes
        /// only -1 or 0. For example, setting true stores -1, and a later read gives true.
        /// </summary>
        [SqlIgnoreProperty]
        public bool IstEinkaufBool { get { return this.IstEinkauf == -1; } set { if (value) this.IstEinkauf = -1; else this.IstEinkauf = 0; } }

        public short IstVerkauf { get; set; }

        [SqlIgnoreProperty]
        public bool IstVerkaufBool { get { return this.IstVerkauf == -1; } set { if (value) this.IstVerkauf = -1; else this.IstVerkauf = 0; } }

        public short IstWarnung { get; set; }

        [SqlIgnoreProperty]
        public bool IstWarnungBool { get { return this.IstWarnung == -1; } set { if (value) this.IstWarnung = -1; else this.IstWarnung = 0; } }

        public string MeldungsText { get; set; }

        public short Aktiv { get; set; }

        [SqlIgnoreProperty]
        public bool AktivBool { get { return this.Aktiv == -1; } set { if (value) this.Aktiv = -1; else this.Aktiv = 0; } }

        /// <summary>
        /// Nullable flag with three states: null, -1 for true, and anything else for false.
        /// </summary>
        public short? PruefungAufMdeGeraet { get; set; }

        /// <summary>
        /// A null short maps to a null bool and back. A value maps as in the other flags, so
        /// PruefungAufMdeGeraet = 0 reads false and setting true stores -1.
        /// </summary>
        [SqlIgnoreProperty]
        public bool? PruefungAufMdeGeraetBool { get { if (!this.PruefungAufMdeGeraet.HasValue) return null; return this.PruefungAufMdeGeraet == -1; } set { if (!value.HasValue) this.PruefungAufMdeGeraet = null; else if (value.Value == true) this.PruefungAufMdeGeraet = -1; else this.PruefungAufMdeGeraet = 0; } }

        /// <summary>
        /// Shallow copy; only strings and value types are held, so the copy can be edited on its
        /// own.
        /// </summary>
        public MdePruefungenItem Clone()
        {
            return (MdePruefungenItem)this.MemberwiseClone();
        }
    }
}
