// Stand-in for the Renlarex host: DruckbelegeKennzeichenItem (Renlarex.OfficeLine.Data.Entities.Main), one print step of a
// document, a row of ELBELORDruckbelegeKennzeichen. The ...Value members give 0 when the column is NULL.
using System;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class DruckbelegeKennzeichenItem : EntityItem
    {
        public short Mandant { get; set; }
        public int BelID { get; set; }
        public short Typ { get; set; }
        public short Druckbeleg { get; set; }
        public short Druckindex { get; set; }
        public bool Warten { get; set; }
        public short? Exemplare { get; set; }
        public short ExemplareValue => Exemplare ?? 0;
        public short? Druckkennzeichen { get; set; }
        public short DruckkennzeichenValue => Druckkennzeichen ?? 0;
        public DateTime? Datum { get; set; }
        public string Mitarbeiter { get; set; }
    }
}
