using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// Row of ELBELORPpsArtikelSplit. Each source article and variant gets one row per SplitIndex.
    /// </summary>
    [SqlTableInstruction("ELBELORPpsArtikelSplit")]
    public class PpsArtikelSplitItem
    {
        [Key]
        public short Mandant { get; set; }

        [Key]
        public string ArtikelnummerQuelle { get; set; }

        [Key]
        public int AuspraegungIDQuelle { get; set; }

        [Key]
        public short SplitIndex { get; set; }

        public string ArtikelnummerSplit { get; set; }

        /// <summary>
        /// Nullable, so a split entry may name only an article number.
        /// </summary>
        public int? AuspraegungIDSplit { get; set; }

        public PpsArtikelSplitItem Clone()
        {
            return (PpsArtikelSplitItem)this.MemberwiseClone();
        }
    }
}
