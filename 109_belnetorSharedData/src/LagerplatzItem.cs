/*
 * A settable data record for one storage place: its position in up to three dimensions, size and
 * load values as nullable decimals, lock and status flags, and stocktaking data. Like
 * LagerortItem, it derives from UserDefinedFieldEntityBase and overrides the user-defined-field
 * class name.
 */
using System;

namespace belnetor.Shared.Data
{
    public class LagerplatzItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "Lagerplatz";

        public int PlatzID { get; set; }
        public short Mandant { get; set; }
        public string Lagerkennung { get; set; }
        /// <summary>
        /// Dimension1 to Dimension3 match the AnzahlDimension counts on LagerortItem only by name;
        /// nothing here checks a value against them.
        /// </summary>
        public int? Dimension1 { get; set; }
        public int? Dimension2 { get; set; }
        public int? Dimension3 { get; set; }
        public short? Dimensionsebene { get; set; }
        public string Kurzbezeichnung { get; set; }
        public string Platzbezeichnung { get; set; }
        public bool IstGesperrt { get; set; }
        public decimal? Hoehe { get; set; }
        public decimal? Breite { get; set; }
        public decimal? Laenge { get; set; }
        public decimal? Volumen { get; set; }
        public decimal? Tragkraft { get; set; }
        public short? Status { get; set; }
        public short? Inventurmethode { get; set; }
        public bool IstGesperrtInventur { get; set; }
        public DateTime? LetztesInventurUebernahmedatum { get; set; }
        public DateTime? LetztesInventurZaehldatum { get; set; }
        public short? LetztesInventurjahr { get; set; }
    }
}
