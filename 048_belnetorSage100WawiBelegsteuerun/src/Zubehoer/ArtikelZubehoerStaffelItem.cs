/*
 * One tier row of ELBELORArtikelZubehoerStaffel: a threshold on origin quantity or price, and the
 * accessory quantity it yields.
 */
namespace belnetor.Sage100.Wawi.Belegsteuerung.Zubehoer
{
    public class ArtikelZubehoerStaffelItem
    {
        public int ZubehoerID { get; set; }
        public short Mandant { get; set; }
        public short Staffelart { get; set; }
        public decimal UrsprungMengePreis { get; set; }
        public decimal? ZubehoerMenge { get; set; }


    }
}
