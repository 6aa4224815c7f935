/*
 * Describes one serial number of an article variant with its release status and expiry date.
 * NewItem is flagged SqlIgnoreProperty.
 */
using System;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    public class SeriennummerItem
    {
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string Seriennummer { get; set; }
        public Int32? Freigabestatus{ get; set; }
        public DateTime? Verfallsdatum { get; set; }

        [SqlIgnoreProperty()]
        public bool NewItem { get; set; }
    }
}
