/*
 * Flat row shape shared by the GetBestand and GetArtikelLagerplatzBestand queries. Bestand holds
 * the converted quantity and MengeBasis the raw one. MengeBasis is selected only by
 * GetArtikelLagerplatzBestand, and Kurzbezeichnung and IstSperrlager only by GetBestand.
 * ChargeBestand is selected by neither.
 */
using System;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    internal class ArtikelBestandFlatItem
    {
        public decimal Bestand { get; set; }
        public decimal MengeBasis { get; set; }
        public string Charge { get; set; }
        public decimal ChargeBestand { get; set; }
        public string Seriennummer { get; set; }
        public int LagerPlatzId { get; set; }
        public string Kurzbezeichnung { get; set; }
        public bool IstSperrlager { get; set; }
        public DateTime? Verfallsdatum { get; set; }
        public short? FreigabeStatus { get; set; }
        public short Mengeart { get; set; }
        public string Mengeneinheit { get; set; }
        public short Dezimalstellen { get; set; }
    }
}
