using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// Row of ELBELORVarianten. BezAuspraegung1 and BezAuspraegung2 name the two dimensions that
    /// Auspraegungen counts.
    /// </summary>
    [SqlTableInstruction("ELBELORVarianten")]
    public class VariantenItem
    {
        [Key]
        public string Variante { get; set; }

        [Key]
        public short Mandant { get; set; }

        public string Bezeichnung { get; set; }

        public short? Auspraegungen { get; set; }

        public string BezAuspraegung1 { get; set; }

        public string BezAuspraegung2 { get; set; }

        public VariantenItem Clone()
        {
            return (VariantenItem)this.MemberwiseClone();
        }
    }
}
