/*
 * Maps a row of abaLadungstraeger keyed by Mandant, Ladungstraeger and Typ. It holds Bezeichnung,
 * Matchcode, nullable Laenge, Breite and Hoehe, Gewicht, Lademeter, an Artikelnummer and a
 * nullable Aktiv.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaLadungstraeger", "Ladungstraeger")]
    public class LadungstraegerItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "Ladungstraeger";

        [Key]
        public short Mandant { get; set; }
        [Key]
        public string Ladungstraeger { get; set; }
        public string Bezeichnung { get; set; }
        public string Matchcode { get; set; }
        public decimal? Laenge { get; set; }
        public decimal? Breite { get; set; }
        public decimal? Hoehe { get; set; }
        public decimal? Gewicht { get; set; }
        public decimal? Lademeter { get; set; }
        public string Artikelnummer { get; set; }
        /// <summary>
        /// Unlike the -1/0 flags in other classes, Aktiv here is a nullable short with no bool
        /// wrapper, so its value is passed through unchanged.
        /// </summary>
        public short? Aktiv { get; set; }
        [Key]
        public short Typ { get; set; }

        public LadungstraegerItem Clone() => (LadungstraegerItem)base.MemberwiseClone();
    }
}
