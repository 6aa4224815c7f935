/*
 * Row shape of abaKommissionierungPalettenPos, written by the insert statement that
 * KommissionierungPalettenPosData builds for this type.
 */
using System;
using belnetor.Shared.FromSage;

namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// A picked pallet position (row of abaKommissionierungPalettenPos): target position, source position, quantity.
    /// </summary>
    public class KommissionierungPalettenPosItem
    {
        public short Mandant { get; set; }
        public long Versandeinheit { get; set; }
        public short Belegjahr { get; set; }
        public int StID { get; set; }
        public int? ReferenzStID { get; set; }
        /// <summary>
        /// The Source fields name the position the quantity was taken from and, like ReferenzStID,
        /// are nullable, whereas the target key Mandant, Versandeinheit, Belegjahr and StID is
        /// non-nullable.
        /// </summary>
        public long? SourceVersandeinheit { get; set; }
        public short? SourceBelegjahr { get; set; }
        public int? SourceStID { get; set; }
        public int? SourceRefStID { get; set; }
        public string Artikelnummer { get; set; }
        public int? AuspraegungID { get; set; }
        public decimal? Menge { get; set; }
        public ArtikelMengenart? MengeArt { get; set; }
        public decimal? MengeBasis { get; set; }
        public string MengeBasisEinheit { get; set; }
        public string Mengeneinheit { get; set; }
        public string Benutzer { get; set; }
    }
}
