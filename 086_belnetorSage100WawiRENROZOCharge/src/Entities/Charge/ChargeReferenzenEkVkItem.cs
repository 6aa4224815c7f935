using belnetor.Shared.Data;
using Renlarex.OfficeLine.Shared;
using System;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge
{
    /// <summary>
    /// Wrapper for the ChargeReferenzenEkVk class in the belnetor.RVB.
    /// </summary>
    public class ChargeReferenzenEkVkItem
    {
        /// <summary>
        /// Per-row parameter bag, never null. The same class serves both the purchase and the sales
        /// reference lists.
        /// </summary>
        private readonly ParameterBag _bag;

        /// <summary> 
        /// Default-Constructor. 
        /// </summary> 
        public ChargeReferenzenEkVkItem()
        {
            _bag = new ParameterBag();
        }

        public ParameterBag Bag { get { return _bag; } }

        /// <summary>
        ///  Gets or sets the bel id.
        /// </summary>
        /// <value>
        ///  The bel id.
        /// </value>
        public int BelId { get; set; }

        /// <summary>
        /// Gets or sets the bel pos id.
        /// </summary>
        /// <value>
        /// The bel pos id.
        /// </value>
        public int BelPosId { get; set; }

        /// <summary>
        /// Gets or sets the A0_Empfaenger.
        /// </summary>
        /// <value>
        /// The A0_Empfaenger.
        /// </value>
        public string A0Empfaenger { get; set; }

        /// <summary>
        /// Gets or sets the A0_Matchcode.
        /// </summary>
        /// <value>
        /// The A0 matchcode.
        /// </value>
        public string A0Matchcode { get; set; }

        /// <summary>
        /// Gets or sets the beleg art.
        /// </summary>
        /// <value>
        /// The beleg art.
        /// </value>
        public string Belegart { get; set; }

        /// <summary>
        /// Gets or sets the bel_date.
        /// </summary>
        /// <value>
        /// The bel_date.
        /// </value>
        public DateTime? Belegdatum { get; set; }

        /// <summary>
        /// Gets or sets the belegjahr.
        /// </summary>
        /// <value>
        /// The belegjahr.
        /// </value>
        public short Belegjahr { get; set; }

        /// <summary>
        /// Gets or sets the belegnummer.
        /// </summary>
        /// <value>
        /// The belegnummer.
        /// </value>
        public string Belegnummer { get; set; }

        /// <summary>
        /// Belegnummer in Format jjjjbnnnnnb.
        /// </summary>
        /// <value>The belegnummer formatiert.</value>
        public string BelegnummerFormatiert { get; set; }

        /// <summary>
        /// Gets or sets the menge basis.
        /// </summary>
        /// <value>
        /// The menge basis decimal.
        /// </value>
        [SqlColumnNameProperty("BelPosMengeBasis")]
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
