/*
 * One production shift of a mandant: its ID, number, kind, start time and the user who entered it.
 */
using belnetor.Shared.Data;
using System;

namespace belnetor.RENROZO
{
    public class ProduktionSchichtItem
    {
        public short Mandant { get; set; }
        public int SchichtID { get; set; }
        public int Schichtnummer { get; set; }
        public int SchichtArt { get; set; }
        public DateTime Beginn { get; set; }
        public string Bearbeiter { get; set; }
    }
}
