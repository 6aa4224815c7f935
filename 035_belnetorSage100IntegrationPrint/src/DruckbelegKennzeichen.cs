using Renlarex.OfficeLine.Wawi.Tools;
using System;

namespace belnetor.Sage100.Integration.Print
{
    /// <summary>
    /// Carries one ELBELORDruckbelegeKennzeichen row; property names must match the column names for
    /// mapping and the upsert.
    /// </summary>
    public class DruckbelegKennzeichen
    {
        public int BelID { get; set; }

        public short Druckbeleg { get; set; }

        public short Mandant { get; set; }

        public short Typ { get; set; }

        public short Druckindex { get; set; }

        public bool Warten { get; set; }

        public short? Exemplare { get; set; }

        public short? Druckkennzeichen { get; set; }

        public DateTime? Datum { get; set; }

        public string Mitarbeiter { get; set; }

        public string BerichtName { get; set; }

        /// <summary>
        /// Not part of the key clause, so the upsert does not match rows on this value.
        /// </summary>
        public int DruckbelegTAN { get; set; }
    }
}
