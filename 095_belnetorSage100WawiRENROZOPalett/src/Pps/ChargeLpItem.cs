/*
 * Holds one storage place's quantity of one batch, with the batch name stored in lower case and
 * set to empty for null or blank input.
 */
using System;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Pps
{
    class ChargeLpItem
    {
        /// <summary>
        /// LPPlatzId
        /// </summary>
        public int PlatzId { get; private set; }
        /// <summary>
        /// Menge
        /// </summary>
        public decimal Menge { get; set; }
        /// <summary>
        /// ChargenBezeichnung (LOWER CASE)
        /// </summary>
        public String Charge { get; private set; }

        /// <summary>
        /// ChargenBezeichnung (LOWER CASE)
        /// </summary>
        public ChargeLpItem(int platzId, decimal menge, String charge)
        {
            if (string.IsNullOrWhiteSpace(charge)) charge = "";

            this.PlatzId = platzId;
            this.Menge = menge;
            // ToLower uses the current culture, so the stored name can depend on it.
            this.Charge = string.IsNullOrWhiteSpace(charge) ? "" : charge.ToLower();
        }

        /// <summary>
        /// Builds the copy through the constructor, so the batch name is normalised again.
        /// </summary>
        public ChargeLpItem Clone()
        {
            return new ChargeLpItem(PlatzId, Menge, Charge);
        }

        /// <summary>
        /// Joins the place id and the batch with a colon; for example, 12 and "AB" give "12:ab".
        /// ChargeLpCol merges items whose keys are equal.
        /// </summary>
        public String CollectionKey { get => $"{PlatzId}:{Charge.ToLower()}"; }
    }
}
