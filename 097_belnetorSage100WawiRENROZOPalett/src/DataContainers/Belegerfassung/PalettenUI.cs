/*
 * Plain data holder for one pallet stock entry: shipping unit, document year, StID, storage place,
 * quantities and article data as settable properties, plus a read-only Key built from three of
 * them.
 */
using System;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers.Belegerfassung
{
    public class PalettenUI
    {
        public string Versandeinheit { get; set; }
        public string VersandeinheitFormatiert { get; set; }

        public Int16 Belegjahr { get; set; }
        public Int32 StID { get; set; }
        public String Lagerkennung { get; set; }
        public Int32 PlatzID { get; set; }
        public string Kurzbezeichnung { get; set; }
        public decimal Bestand { get; set; }
        public decimal Menge { get; set; }
        public string Mengeneinheit { get; set; }
        public Int16 MengeNks { get; set; }

        public string GUID { get; set; }
        public string Key
        {
            get
            {
                // Joins Versandeinheit, Belegjahr and StID with "::"; Versandeinheit "1234",
                // Belegjahr 24 and StID 5 give "1234::24::5", and a null Versandeinheit gives
                // "::24::5".
                return string.Format("{0}::{1}::{2}", Versandeinheit, Belegjahr, StID);
            }
        }

        public bool Dirty { get; set; }
        public bool Deleted { get; set; }



        public string Artikelnummer { get; set; }
        public Int32 AuspraegungId { get; set; }
        public string Charge { get; set; }

        public string Seriennummern { get; set; }
        public string FreigabeStatus { get; set; }





    }



}
