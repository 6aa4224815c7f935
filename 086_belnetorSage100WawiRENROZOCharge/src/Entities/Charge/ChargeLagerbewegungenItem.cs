using System;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge
{
    /// <summary>
    /// Data item for one stock movement of a batch. Only the Intern code gets derived text; every
    /// other property is a plain carrier for whatever the query supplies.
    /// </summary>
    public class ChargeLagerbewegungenItem
    {
        /// <summary>
        /// The bag is created once per instance and the reference is never replaced, so callers may
        /// cache the Bag reference and still see later additions.
        /// </summary>
        private readonly ParameterBag _bag;

        public ChargeLagerbewegungenItem()
        {
            _bag = new ParameterBag();
        }

        public ParameterBag Bag
        {
            get { return _bag; }
        }

        /// <summary>
        /// Auftrag
        /// </summary>
        public int Job { get; set; }

        /// <summary>
        /// Lagerjob Bezeichnung
        /// </summary>
        public string LagerjobText { get; set; }

        /// <summary>
        /// Buchungs-ID
        /// </summary>
        public int BuchungsID { get; set; }

        /// <summary>
        /// Lagerbewegungsart
        /// </summary>
        public string Bewegungsart { get; set; }

        /// <summary>
        /// Lagerbewegungsart Bezeichnung
        /// </summary>
        public string BewegungsartBezeichnung { get; set; }

        /// <summary>
        /// Datum
        /// </summary>
        public DateTime? Bewegungsdatum { get; set; }

        /// <summary>
        /// Herkunft
        /// </summary>
        public string HerkunftsLagerplatz { get; set; }

        /// <summary>
        /// Ziel
        /// </summary>
        public string ZielLagerplatz { get; set; }

        /// <summary>
        /// Menge (Chargeneinheit)
        /// </summary>
        public decimal MengeCharge { get; set; }

        /// <summary>
        /// Mengeneinheit Lager
        /// </summary>
        public string MengeLagerEinheit { get; set; }

        /// <summary>
        /// Mengeneinheit Lager NKS
        /// </summary>
        public short MengeLagerNks { get; set; }

        /// <summary>
        /// Intern
        /// </summary>
        public int Intern { get; set; }

        /// <summary>
        /// Maps the Intern code to a display text for cancellation-related movements. Codes 1 to 4
        /// have a text; any other value, including 0, yields null, so callers must handle a null
        /// result.
        /// </summary>
        public string InternText
        {
            get
            {
                switch (Intern)
                {
                    case 1: return "Zugang wegen Storno";
                    case 2: return "Abgang wegen Storno";
                    case 3: return "Umbuchung wegen Storno";
                    case 4: return "Storniert";
                }

                // Null rather than an empty string lets a grid show an empty cell and lets callers
                // tell "no cancellation" apart from a mapped code.
                return null;
            }
        }

        /// <summary>
        /// Timestamp
        /// </summary>
        public byte[] Timestamp { get; set; }
    }
}
