/*
 * One dated stock projection row, bulk inserted into abaDisLagerbestandZukunft. CalculateParallel
 * fills only the key fields, Datum and MengeBasis, and the other quantity columns stay null.
 */
using System;

namespace belnetor.Disposition.Bestand
{
    class LagerbestandZukunftItem
    {
        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public string Standort { get; set; }
        public DateTime Datum { get; set; }
        public decimal? MengeBasis { get; set; }
        public decimal? MengeBasisAutoDispo { get; set; }
        public decimal? MengeBasisAufgeloest { get; set; }
        public decimal? MengeBasisRahmen { get; set; }
        public decimal? MengeBasisOhneZugang { get; set; }
    }
}
