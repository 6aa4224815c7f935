/*
 * Data holder that SqlTableInstruction ties to ELBELORVariantenAnzeigeTexte and keys by
 * AuspraegungID and Mandant. It holds a combined text and two separate texts for a variant.
 */
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// Row of ELBELORVariantenAnzeigeTexte holding display texts per AuspraegungID and Mandant.
    /// </summary>
    [SqlTableInstruction("ELBELORVariantenAnzeigeTexte")]
    public class VariantenAnzeigeTexteItem
    {
        [Key]
        public int AuspraegungID { get; set; }

        [Key]
        public short Mandant { get; set; }

        public string AuspraegungText { get; set; }

        public string Auspraegung1Text { get; set; }

        public string Auspraegung2Text { get; set; }

        /// <summary>
        /// Shallow copy; only strings and value types are held, so the copy can be edited on its
        /// own.
        /// </summary>
        public VariantenAnzeigeTexteItem Clone()
        {
            return (VariantenAnzeigeTexteItem)this.MemberwiseClone();
        }
    }
}
