using System;

namespace belnetor.RENROZO.Chargen
{
    /// <summary>
    /// One feedback row of a production order per batch (abaWareneinsatzChargenDetailsFM for
    /// output, abaWareneinsatzChargenDetailsMA for material).
    /// </summary>
    public class WareneinsatzChargenDetailsPpsItem
    {
        public short Mandant { get; set; }
        public int RueckmeldungID { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Charge { get; set; }
        public string KeyValue { get; set; }
        public int BelID { get; set; }
        public DateTime? Datum { get; set; }
        public decimal Menge { get; set; }
    }
}
