using System;

namespace belnetor.MdeNext.Data
{
    /// <summary>
    /// A serial number with its item and variant. AuspraegungId is not nullable here, unlike on the
    /// other items.
    /// </summary>
    public class SeriennummerItem
    {

        /// <summary>
        /// Liefert oder setzt die Seriennummer.
        /// </summary>
        public string Seriennummer { get; set; } = "";

        /// <summary>
        /// Liefert oder setzt die Artikelnummer
        /// </summary>
        public string Artikelnummer { get; set; }

        /// <summary>
        /// Liefert oder setzt die AuspraegungID.
        /// </summary>
        public int AuspraegungId { get; set; }

        public int? Freigabestatus { get; set; }

        public DateTime? Verfallsdatum { get; set; }
    }  
}
