using belnetor.Extensions.Data;

namespace belnetor.MdeNext.Data
{
    /// <summary>
    /// Maps rows of ELBELORArtikelKunden; the four Key properties together form the identity, so one
    /// row exists per client, customer, article and variant.
    /// </summary>
    [SqlTableInstruction("ELBELORArtikelKunden")]
    public class ArtikelKundenItem
    {
        [Key]
        public short Mandant { get; set; }
        [Key]
        public string Kunde { get; set; } = "";
        [Key]
        public string Artikelnummer { get; set; } = "";
        [Key]
        public int AuspraegungID { get; set; }
        public string Referenznummer { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public decimal? Einzelpreis { get; set; }
        public decimal? Rabattsatz { get; set; }
        public string Verkaufsmengeneinheit { get; set; }
        public short? DezimalstellenVK { get; set; }
        public decimal? UmrechnungsfaktorVK { get; set; }
    }
}
