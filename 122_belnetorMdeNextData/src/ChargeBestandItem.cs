/*
 * Plain data holder for the stock figures of one Charge of an Artikel and AuspraegungId, with no
 * logic. NewItem is its only member marked SqlIgnoreProperty, and the nullable fields allow a
 * missing date, status and quantity.
 */
using belnetor.Extensions.Data;
using System;

namespace belnetor.Mde.Next.Data
{
    public class ChargeBestandItem
    {
        public string Artikel { get; set; }
        public int AuspraegungId { get; set; }
        public string Charge { get; set; }
        public string ChargeExtern { get; set; }
        public DateTime? Verfallsdatum { get; set; }
        public short? Freigabestatus { get; set; }
        public decimal Bestand { get; set; }
        
        public decimal? Menge { get; set; }
        public DateTime? ErstelltDatum { get; set; }

        [SqlIgnoreProperty]
        public bool NewItem { get; set; }
    }
}
