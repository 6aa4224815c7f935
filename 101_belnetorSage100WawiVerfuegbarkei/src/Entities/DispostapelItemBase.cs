/*
 * Holds the stack key, type, order week, order date and Verursacher flag of a disposition stack,
 * separate from the DispostapelItem entity. The copy constructor takes exactly these five values.
 */
using System;
using Renlarex.OfficeLine.Data.Entities.Main;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Entities
{
    public class DispostapelItemBase
    {
        public DispostapelItemBase()
        { }

        public DispostapelItemBase(DispostapelItem source)
            : this()
        {
            this.Stapelkennung = source.Stapelkennung;
            this.Stapeltyp = source.Stapeltyp;
            this.Bestellwoche = source.Bestellwoche;
            this.Bestelltermin = source.Bestelltermin;
            this.Verursacher = source.Verursacher;
        }

        public string Stapelkennung { get; set; }
        public short Stapeltyp { get; set; }
        public int? Bestellwoche { get; set; }
        public DateTime? Bestelltermin { get; set; }
        public bool Verursacher { get; set; }
    }
}
