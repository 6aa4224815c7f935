using System;

namespace belnetor.RENROZO.Seriennummern
{
    /// <summary>
    /// One feedback row of a production order per serial number (abaWareneinsatzSeriennummernDetailsFM
    /// for output, abaWareneinsatzSeriennummernDetailsMA for material).
    /// </summary>
    public class WareneinsatzSeriennummernDetailsPpsItem
    {
        public short Mandant { get; set; }
        public int RueckmeldungID { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Seriennummer { get; set; }
        public string KeyValue { get; set; }
        public int BelID { get; set; }
        public DateTime? Datum { get; set; }
        public decimal Menge { get; set; }
    }
}
