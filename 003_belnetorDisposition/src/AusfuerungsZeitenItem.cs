/*
 * Holds one execution-time record whose property names match the parameters of
 * AusfuerungsZeitenData.Insert.
 */
using System;

namespace belnetor.Disposition
{
    public class AusfuerungsZeitenItem
    {
        public short? Mandant { get; set; }
        public string Bezeichnung { get; set; }
        public DateTime? StartZeit { get; set; }
        public DateTime? EndeZeit { get; set; }
        public decimal? DauerSec { get; set; }
        public decimal? DauerMin { get; set; }
    }
}
