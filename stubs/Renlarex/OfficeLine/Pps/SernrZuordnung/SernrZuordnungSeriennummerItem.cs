// Stand-in for the Renlarex host: one serial number of a production order's serial number assignment
// (Renlarex.OfficeLine.Pps.SernrZuordnung.SernrZuordnungSeriennummerItem; Postypes is its position kind).
using System;

namespace Renlarex.OfficeLine.Pps.SernrZuordnung
{
    public class SernrZuordnungSeriennummerItem
    {
        public enum Postypes
        {
            /// <summary>A serial number of the produced article.</summary>
            Ursprung = 0,
            /// <summary>A serial number of a material that went into it.</summary>
            Ziel = 1
        }

        public Postypes Postype { get; set; }
        public string Artikelnummer { get; set; } = string.Empty;
        public int AuspraegungsHandle { get; set; }
        public string Seriennummer { get; set; } = string.Empty;
        public DateTime Datum { get; set; }
        public int RueckmeldungsHandle { get; set; }
        public short RueckmeldungTyp { get; set; }
        public bool IstAktuelleRueckmeldung { get; set; }
    }
}
