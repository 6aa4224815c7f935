/*
 * Plain data record pairing a Mandant, article number and AuspraegungID with an optional Datum and
 * a Herkunft text, holding no logic.
 */
using System;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit
{
    public class VerfuegbarkeitArtikelItem
    {
        public int ID { get; set; }

        public short? Mandant { get; set; }

        public string Artikelnummer { get; set; }

        public int AuspraegungID { get; set; }

        public DateTime? Datum { get; set; }

        public string Herkunft { get; set; }
    }
}
