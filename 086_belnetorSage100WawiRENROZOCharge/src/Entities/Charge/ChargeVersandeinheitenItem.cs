using Renlarex.OfficeLine.Shared;
using System;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge
{
    /// <summary>
    /// Wrapper for the ChargeVersandeinheiten class in the belnetor.RVB.
    /// </summary>
    public class ChargeVersandeinheitenItem
    {
        /// <summary>
        /// Per-row parameter bag, never null.
        /// </summary>
        private readonly ParameterBag _bag;

        /// <summary> 
        /// Default-Constructor. 
        /// </summary> 
        public ChargeVersandeinheitenItem()
        {
            _bag = new ParameterBag();
        }

        public ParameterBag Bag { get { return _bag; } }

        /// <summary>
        /// Gets or sets the versandeinheit.
        /// </summary>
        /// <value>
        /// The versandeinheit.
        /// </value>
        public long Versandeinheit { get; set; }

        /// <summary>
        /// Gets or sets the Belegjahr.
        /// </summary>
        /// <value>
        /// Belegjahr.
        /// </value>
        public short Belegjahr { get; set; }
        
        /// <summary>
        /// Gets or sets the sortier id.
        /// </summary>
        /// <value>
        /// The sortier id.
        /// </value>
        public int StId { get; set; }

        /// <summary>
        /// Gets or sets the palette id.
        /// </summary>
        /// <value>
        /// The palette id.
        /// </value>
        public int PalId { get; set; }
        
        /// <summary>
        /// Versandeinheit in Format jjmmb00000
        /// </summary>
        /// <value>The versandeinheit formatiert.</value>
        public string VersandeinheitFormatiert { get; set; }

        /// <summary>
        /// Gets or sets the vater versandeinheit formatiert.
        /// </summary>
        /// <value>
        /// The vater versandeinheit formatiert.
        /// </value>
        public string VaterVersandeinheitFormatiert { get; set; }

        /// <summary>
        /// Gets or sets the herstellungsdatum.
        /// </summary>
        /// <value>
        /// The herstellungsdatum.
        /// </value>
        public DateTime? Herstellungsdatum { get; set; }
        
        /// <summary>
        /// Gets or sets the lagerplatz identifier.
        /// </summary>
        /// <value>
        /// The lagerplatz identifier.
        /// </value>
        public int LagerplatzId { get; set; }

        /// <summary>
        /// Gets or sets the lagerplatz.
        /// </summary>
        /// <value>
        /// The lagerplatz.
        /// </value>
        public string Lagerplatz { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether this instance is in bestand.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance is in bestand; otherwise, <c>false</c>.
        /// </value>
        public bool IstInBestand { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether this instance is deleted.
        /// </summary>
        /// <value>
        ///   <c>true</c> if this instance is deleted; otherwise, <c>false</c>.
        /// </value>
        public bool IstGeloescht { get; set; }

        /// <summary>
        /// entspricht dem Status aus AIDs. aktive VEs können weiter bearbeitet werden. Inaktive VEs sind früher berarbeitet worden z. B. in 
        /// Statistik.
        /// </summary>
        /// <value>Status aus AiDs, überschreibt IstGeloescht. aktive VEs können weiter bearbeitet werden. Inaktive VEs sind früher berarbeitet worden z. B. in  Statistik/ Gelöscht</value>
        public bool Aktiv { get; set; }

        /// <summary>
        /// Gets or sets the freigabe status.
        /// </summary>
        public short? FreigabeStatus { get; set; }


        /// <summary>
        /// Gets or sets the freigabe datum.
        /// </summary>
        /// <value>
        /// The freigabe datum.
        /// </value>
        public DateTime? FreigabeDatum { get; set; }

        /// <summary>
        /// Gets or sets the grund.
        /// </summary>
        /// <value>
        /// The grund.
        /// </value>
        public string Grund { get; set; }

        /// <summary>
        /// Gets or sets the menge.
        /// </summary>
        /// <value>
        /// The menge.
        /// </value>
        public decimal Menge { get; set; }

        /// <summary>
        /// Gets or sets the mengeneinheit.
        /// </summary>
        /// <value>
        /// The mengeneinheit.
        /// </value>
        public string Mengeneinheit { get; set; }

        /// <summary>
        /// Gets or sets the menge in basiseinheit.
        /// </summary>
        /// <value>
        /// The mengeneinheit.
        /// </value>
        public decimal MengeCharge { get; set; }

        /// <summary>
        /// Gets or sets the Gets or sets the menge basis.
        /// </summary>
        /// <value>
        /// The menge basis.
        /// </value>
        public decimal MengeBasis { get; set; }

        /// <summary>
        /// Gets or sets the menge basis einheit.
        /// </summary>
        /// <value>
        /// The menge basis einheit.
        /// </value>
        public string MengeBasisEinheit { get; set; }

        /// <summary>
        /// Gets or sets the menge basis nks.
        /// </summary>
        /// <value>
        /// The menge basis nks.
        /// </value>
        public short MengeBasisNks { get; set; }

        /// <summary>
        /// Gets or sets the GUID
        /// </summary>
        /// <value>
        /// The GUID.
        /// </value>
        public string Guid { get; set; }

        /// <summary>
        /// Row version used for concurrency checks when the row is written back.
        /// </summary>
        public byte[] Timestamp { get; set; }
    }
}
