/*
 * Describes stock per client, article, variant, location and batch in base units, with a shallow
 * copy and an available quantity computed from stock minus blocked stock.
 */
using belnetor.Shared.Data;
using System;

namespace belnetor.Disposition
{
    public class DisBestandChargeItem
    {
        public Int16 Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public Int32 AuspraegungID { get; set; }
        public string Standort { get; set; }
        public String Charge { get; set; }
        public DateTime? Verfallsdatum { get; set; }
        public decimal? BestandBasis { get; set; }
        public decimal? MengeGesperrtBasis { get; set; }

        /// <summary>
        /// A null stock or blocked quantity counts as zero, so null stock with 3 blocked yields -3.
        /// </summary>
        [SqlIgnoreProperty]
        public decimal? BestandBasisAvailable {get { return BestandBasis.GetValueOrDefault() - MengeGesperrtBasis.GetValueOrDefault(); } }


        public DisBestandChargeItem Clone()
        {
            return (DisBestandChargeItem)MemberwiseClone();
        }
    }

}
