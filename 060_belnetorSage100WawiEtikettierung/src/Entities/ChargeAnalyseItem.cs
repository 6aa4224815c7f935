/*
 * Carries one analysis result for a batch of an article as plain settable properties with no logic
 * of its own. The actual value, target value and both tolerance bounds each appear three times, as
 * nullable decimal, string and nullable DateTime. One item can therefore carry a characteristic's
 * values in any of these forms. Nothing here checks which form is filled or whether the minimum
 * lies below the maximum.
 */
using System;

namespace belnetor.Sage100.Wawi.Etikettierung.Entities
{
    public class ChargeAnalyseItem
    {

        public short Mandant { get; set; }
        public string Artikelnummer { get; set; }
        public string Charge { get; set; }
        public int MerkmalID { get; set; }
        public string Bezeichnung { get; set; }
        /// <summary>
        /// MerkmalGruppe is nullable while MerkmalID is not, so an item may have no group.
        /// </summary>
        public int? MerkmalGruppe { get; set; }
        public string Bemerkungen { get; set; }
        public string Bearbeiter { get; set; }
        public DateTime? Datum { get; set; }
        public string StatusBearbeiter { get; set; }
        public DateTime? StatusDatum { get; set; }
        public int AnalysenID { get; set; }
        public string ProbenPalette { get; set; }
        public string ProbenQuelle { get; set; }
        /// <summary>
        /// In the numeric form, null marks a value that is not set, so a real 0 stays
        /// distinguishable from a missing value.
        /// </summary>
        public decimal? IstwertNum { get; set; }
        public decimal? SollwertNum { get; set; }
        public decimal? ToleranzAbsolutMinNum { get; set; }
        public decimal? ToleranzAbsolutMaxNum { get; set; }
        /// <summary>
        /// The text form holds the same four values as strings, with no parsing or validation.
        /// </summary>
        public string IstwertText { get; set; }
        public string SollwertText { get; set; }
        public string ToleranzAbsolutMinText { get; set; }
        public string ToleranzAbsolutMaxText { get; set; }
        public DateTime? IstwertDate { get; set; }
        public DateTime? SollwertDate { get; set; }
        public DateTime? ToleranzAbsolutMinDate { get; set; }
        public DateTime? ToleranzAbsolutMaxDate { get; set; }

    }
}
