using Renlarex.OfficeLine.Shared;
using System;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge
{
    /// <summary>
    /// Wrapper for the ChargeKommissionierung class in the belnetor.RVB.
    /// </summary>
    public class ChargeKommissionierungItem
    {
        /// <summary>
        /// Per-row parameter bag, never null.
        /// </summary>
        private readonly ParameterBag _bag;

        /// <summary> 
        /// Default-Constructor. 
        /// </summary> 
        public ChargeKommissionierungItem()
        {
            _bag = new ParameterBag();
        }

        public ParameterBag Bag { get { return _bag; } }

        /// <summary>
        /// Gets or sets the row number.
        /// </summary>
        /// <value>
        /// The row number.
        /// </value>
        public int RowNumber { get; set; }

        /// <summary>
        /// Gets or sets the a0_empfaenger.
        /// </summary>
        /// <value>
        /// The a0_empfaenger.
        /// </value>
        public string A0Empfaenger { get; set; }

        /// <summary>
        /// Gets or sets the A0 matchcode.
        /// </summary>
        /// <value>
        /// The A0 matchcode.
        /// </value>
        public string A0Matchcode { get; set; }

        /// <summary>
        /// Gets or sets the bel_date.
        /// </summary>
        /// <value>
        /// The bel_date.
        /// </value>
        public DateTime? Belegdatum { get; set; }

        /// <summary>
        /// Gets or sets the bel_jahr.
        /// </summary>
        /// <value>
        /// The bel_jahr.
        /// </value>
        public short Belegjahr { get; set; }

        /// <summary>
        /// Gets or sets the menge basis.
        /// </summary>
        /// <value>
        /// The menge basis decimal.
        /// </value>
        public decimal MengeBasis { get; set; }

        /// <summary>
        /// Gets or sets the menge charge.
        /// </summary>
        /// <value>
        /// The menge charge.
        /// </value>
        public decimal MengeCharge { get; set; }

        /// <summary>
        /// Gets or sets the menge_be.
        /// </summary>
        /// <value>
        /// The menge_be.
        /// </value>
        public string MengeBasisEinheit { get; set; }

        /// <summary>
        /// Gets or sets the menge_nk.
        /// </summary>
        /// <value>
        /// The menge_nk.
        /// </value>
        public short MengeBasisNks { get; set; }

        /// <summary>
        /// Row version used for concurrency checks when the row is written back.
        /// </summary>
        public byte[] Timestamp { get; set; }
    }
}
