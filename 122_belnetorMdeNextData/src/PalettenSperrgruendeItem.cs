/*
 * Data holder that SqlTableInstruction ties to abaPalettenSperrgruende and keys by Mandant,
 * Versandeinheit, Belegjahr and Sperrgrund. It records who set and who released a block, and when,
 * along with a measure and a comment.
 */
using belnetor.Extensions.Data;
using System;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaPalettenSperrgruende")]
    public class PalettenSperrgruendeItem
    {
        [Key]
        public short Mandant { get; set; }

        [Key]
        public long Versandeinheit { get; set; }

        [Key]
        public short Belegjahr { get; set; }

        [Key]
        public int Sperrgrund { get; set; }

        public string Bezeichnung { get; set; }

        /// <summary>
        /// Plain short with no bool twin, so callers must know the stored convention themselves.
        /// </summary>
        public short IstGesperrt { get; set; }

        public string GesperrtBearbeiter { get; set; }

        /// <summary>
        /// This date and FreigabeDatum are nullable, so an unset step stays null rather than
        /// DateTime.MinValue.
        /// </summary>
        public DateTime? GesperrtDatum { get; set; }

        public string FreigabeBearbeiter { get; set; }

        public DateTime? FreigabeDatum { get; set; }

        public Guid RowGuid { get; set; }

        public string Massnahme { get; set; }

        public string Kommentar { get; set; }

        public PalettenSperrgruendeItem Clone()
        {
            return (PalettenSperrgruendeItem)this.MemberwiseClone();
        }
    }
}
