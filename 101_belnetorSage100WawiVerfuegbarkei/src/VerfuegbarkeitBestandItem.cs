/*
 * Data record for one article variant's stock at a Lieferdatum; the delivery date manager uses
 * Bestand as a running per-date bucket that open order quantities are added to and taken from.
 */
using System;
using belnetor.Shared.Data;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit
{
    public class VerfuegbarkeitBestandItem
    {
        public int ID { get; set; }

        public int ConnID { get; set; }

        public short? Mandant { get; set; }

        public string Artikelnummer { get; set; }

        public int AuspraegungID { get; set; }

        public DateTime? Lieferdatum { get; set; }

        public decimal? Bestand { get; set; }

        public decimal? Menge { get; set; }

        /// <summary>
        /// Set by the manager only after an article's positions were prepared without an exception;
        /// SaveArtikel writes back only items that have it.
        /// </summary>
        [SqlIgnoreProperty]
        public DateTime? DateDone { get; set; }

        [SqlIgnoreProperty]
        public ArtikelStructure ArtikelStructure { get; set; }
    }
}
