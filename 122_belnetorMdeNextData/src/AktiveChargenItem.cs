/*
 * Maps a row of abaAktiveChargen; unlike the other items in this namespace it marks no property
 * with the Key attribute.
 */
using System;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [belnetor.Extensions.Data.SqlTableInstruction("abaAktiveChargen")]
    public class AktiveChargenItem
    {
        public Int16 Mandant { get; set; }

        public string Arbeitsplatz { get; set; }

        public string Artikelnummer { get; set; }

        public DateTime BeginnDatum { get; set; }

        public string BeginnBearbeiter { get; set; }

        /// <summary>
        /// EndeDatum is nullable while BeginnDatum is not, so a row can hold a begin without an
        /// end.
        /// </summary>
        public DateTime? EndeDatum { get; set; }

        public string EndeBearbeiter { get; set; }

        public string Charge { get; set; }
        
        public long? Versandeinheit { get; set; }

        public Int16? Belegjahr { get; set; }
        /// <summary>
        /// Shallow copy through MemberwiseClone.
        /// </summary>
        public AktiveChargenItem Clone()
        {
            return (AktiveChargenItem)this.MemberwiseClone();
        }

    }
}
