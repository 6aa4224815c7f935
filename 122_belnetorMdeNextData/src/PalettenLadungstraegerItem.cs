/*
 * Maps one load carrier of a shipping unit and converts it into a LadungstraegerItem.
 */
using System;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaPalettenLadungstraeger")]
    public class PalettenLadungstraegerItem
    {
        /// <summary>
        /// Copies ten fields: Bezeichnung, Breite, Gewicht, Hoehe, Lademeter, Ladungstraeger,
        /// Laenge, Mandant, Matchcode and Typ. Shipping unit, year, GUID, article, wall height,
        /// counts, factors and Berechnungsart are not carried over.
        /// </summary>
        public LadungstraegerItem ToLadungstragerItem()
        {
            return new LadungstraegerItem()
                   {
                                                Bezeichnung = this.Bezeichnung,
                                                Breite = this.Breite,
                                                Gewicht = this.Gewicht,
                                                Hoehe = this.Hoehe,
                                                Lademeter = this.Lademeter,
                                                Ladungstraeger = this.Ladungstraeger,
                                                Laenge = this.Laenge,
                                                Mandant = this.Mandant,
                                                Matchcode = this.Matchcode,
                                                Typ = this.Typ
                   };
        }

        /// <summary>
        /// Mandant, Versandeinheit, BelegJahr, Ladungstraeger and Typ are marked Key together.
        /// </summary>
        [Key] public short Mandant { get; set; }
        [Key] public long Versandeinheit { get; set; }
        [Key] public short BelegJahr { get; set; }
        [Key] public string Ladungstraeger { get; set; }
        public string Bezeichnung { get; set; }
        public string Matchcode { get; set; }
        public decimal? Laenge { get; set; }
        public decimal? Breite { get; set; }
        public decimal? Hoehe { get; set; }
        public decimal? Gewicht { get; set; }
        public decimal? Lademeter { get; set; }
        public decimal? GewichtsFaktor { get; set; }
        public string Artikelnummer { get; set; }
        public System.Guid GUID { get; set; }
        public decimal? WandHoehe { get; set; }
        [Key] public short Typ { get; set; }
        public int? Anzahl { get; set; }
        public int? AnzahlFaktor{ get; set; }
        public short Berechnungsart { get; set; }

        public PalettenLadungstraegerItem Clone()
        {
            // MemberwiseClone gives a copy whose members are all value types, nullable values or
            // strings, so later changes to the copy do not reach this instance.
            return (PalettenLadungstraegerItem) this.MemberwiseClone();
        }
    }
}
