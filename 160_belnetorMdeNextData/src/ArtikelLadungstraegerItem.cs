/*
 * Row of abaArtikelLadungstraeger with a five-part key of Mandant, AuspraegungID, Typ,
 * Artikelnummer and Ladungstraeger, plus AnzahlFaktor and Berechnungsart; Clone returns a shallow
 * copy.
 */
using System;
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [belnetor.Data.SqlTableInstructionAttribute("abaArtikelLadungstraeger")]
    public class ArtikelLadungstraegerItem
    {
		[belnetor.Data.KeyAttribute()]
		public Int16 Mandant { get; set; }
		[belnetor.Data.KeyAttribute()]
		public Int32 AuspraegungID { get; set; }
		[belnetor.Data.KeyAttribute()]
		public Int16 Typ { get; set; }
		[belnetor.Data.KeyAttribute()]
		public string Artikelnummer { get; set; } = "";
		[belnetor.Data.KeyAttribute()]
		public string Ladungstraeger { get; set; } = "";

        /// <summary>
        /// Both non-key values are non-nullable, so a new instance holds 0 in each until set.
        /// </summary>
        public Int32 AnzahlFaktor { get; set; }
        public Int16 Berechnungsart { get; set; }

        public ArtikelLadungstraegerItem Clone()
        {
            return (ArtikelLadungstraegerItem)(this.MemberwiseClone());
        }

       
    }
}
