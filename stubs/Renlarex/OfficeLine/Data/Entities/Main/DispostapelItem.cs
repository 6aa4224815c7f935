// Stand-in for the Renlarex host: a disposition stack header, a row of ELBELORDispoStapel (Renlarex.OfficeLine.Data.Entities.Main.DispostapelItem).
using System;
using Renlarex.OfficeLine.Data.Entities;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class DispostapelItem : EntityItem
    {
        public short Mandant { get; set; }
        public string Stapelkennung { get; set; }
        public short Stapeltyp { get; set; }
        public DateTime? Dispotermin { get; set; }
        public int? Dispowoche { get; set; }
        public DateTime? Bestelltermin { get; set; }
        public int? Bestellwoche { get; set; }
        public DateTime DispoterminValue => Dispotermin ?? default(DateTime);
        public DateTime BestellterminValue => Bestelltermin ?? default(DateTime);
        public bool Gebindefaktor { get; set; }
        public bool Mindestbestellmenge { get; set; }
        public int DispowocheValue => Dispowoche ?? 0;
        public int BestellwocheValue => Bestellwoche ?? 0;
            // the batch holds demands with originators (101)
        public bool Verursacher { get; set; }
}
}
