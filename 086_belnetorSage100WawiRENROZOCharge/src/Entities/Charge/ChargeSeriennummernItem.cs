using Renlarex.OfficeLine.Shared;
using System;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge
{
    /// <summary>
    /// Wrapper for the ChargeSeriennummern class in the belnetor.RVB.
    /// </summary>
    public class ChargeSeriennummernItem
    {
        /// <summary>
        /// Per-row parameter bag, never null.
        /// </summary>
        private readonly ParameterBag _bag;

        /// <summary> 
        /// Default-Constructor. 
        /// </summary> 
        public ChargeSeriennummernItem()
        {
            _bag = new ParameterBag();
        }

        public ParameterBag Bag { get { return _bag; } }

        /// <summary>
        /// Gets or sets the rueckmeldung id.
        /// </summary>
        /// <value>
        /// The rueckmeldung id.
        /// </value>
        public int RueckmeldungId { get; set; }

        /// <summary>
        /// Gets or sets the fa bel id.
        /// </summary>
        /// <value>
        /// The fa bel id.
        /// </value>
        public int FaBelId { get; set; }

        /// <summary>
        /// Gets or sets the seriennummer.
        /// </summary>
        /// <value>
        /// The seriennummer.
        /// </value>
        public string Seriennummer { get; set; }

        /// <summary>
        /// Gets or sets the bemerkungen.
        /// </summary>
        /// <value>
        /// The bemerkungen.
        /// </value>
        public string Bemerkungen { get; set; }

        /// <summary>
        /// Gets or sets the source.
        /// </summary>
        /// <value>
        /// The source.
        /// </value>
        public string Source { get; set; }

        /// <summary>
        /// Gets or sets the herkunft.
        /// </summary>
        /// <value>
        /// The herkunft.
        /// </value>
        public string Herkunft { get; set; }

        /// <summary>
        /// Gets or sets the datum.
        /// </summary>
        /// <value>
        /// The datum.
        /// </value>
        public DateTime? Datum { get; set; }

        /// <summary>
        /// Gets or sets the aba freigabestatus.
        /// </summary>
        /// <value>
        /// The aba freigabestatus.
        /// </value>
        public short? abaFreigabeStatus { get; set; }

        /// <summary>
        /// Row version used for concurrency checks when the row is written back.
        /// </summary>
        public byte[] Timestamp { get; set; }
    }
}
