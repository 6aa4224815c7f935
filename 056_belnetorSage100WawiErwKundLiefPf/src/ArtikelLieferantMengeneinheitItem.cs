/*
 * Holds one supplier purchase-unit row as read from either source table, with its purchase unit,
 * texts, conversion factors, price and discount.
 */
using System;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege
{
    public class ArtikelLieferantMengeneinheitItem
    {
        private decimal _umrechnungsfaktorEK;

        public Int16 Mandant {  get; set; }
        public string Lieferant { get; set; }
        public string Artikelnummer { get; set; }
        public Int32 AuspraegungID { get; set; }
        public string Einkaufsmengeneinheit { get; set; }
        public string Bestellnummer { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        public decimal? Mindestbestellmenge { get; set; }
        public Int16? DezimalstellenEK { get; set; }
        /// <summary>
        /// A stored factor of zero is read as 1 and written back, so a row without a factor
        /// converts one to one.
        /// </summary>
        public decimal UmrechnungsfaktorEK { get => _umrechnungsfaktorEK == decimal.Zero ? _umrechnungsfaktorEK = decimal.One : _umrechnungsfaktorEK; set => _umrechnungsfaktorEK = value; }
        public decimal? UmrechnungsfaktorVPEK { get; set; }
        public short? PreiseinheitEK { get; set; }
        public decimal? Einzelpreis {  get; set; }
        public decimal? Rabattsatz {  get; set; }
        public bool IstStandard {  get; set; }
    }
}
