/*
 * One picking record of a shipping unit, with date, article, variant, descriptions and quantity.
 * The same type serves both directions: IstKommissionierungIn marks which one, and
 * VersandeinheitMainContainer keeps such records in two separate lists, KommissionierungIn and
 * KommissionierungOut.
 */
using System;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten
{
    public class VersandeinheitKommissionierungInOutItem
    {
        #region Private Fields
        private readonly ParameterBag _bag;
        // PROTECTED REGION ID(68321253) START PrivateFieldsRegion
        // PROTECTED REGION END 
        #endregion

        #region Constructors
        public VersandeinheitKommissionierungInOutItem()
        {
            _bag = new ParameterBag();
        }
        #endregion

        #region Public Properties
        public ParameterBag Bag
        {
            get { return _bag; }
        }
        public int RecordId { get; set; }
        /// <summary>
        /// This flag repeats the direction that list membership in the main container already
        /// implies. Code that fills the lists has to keep the two consistent.
        /// </summary>
        public bool IstKommissionierungIn { get; set; }
        public DateTime Datum { get; set; }
        public string VersandeinheitFormatiert { get; set; }
        /// <summary>
        /// Versandeinheit and Belegjahr together name the shipping unit, while
        /// VersandeinheitFormatiert is only its display form.
        /// </summary>
        public long Versandeinheit { get; set; }
        public short Belegjahr { get; set; }
        public int StId { get; set; }
        public string Artikelnummer { get; set; }
        public int? AuspraegungId { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        /// <summary>
        /// The quantity is stated in Mengeneinheit. Unlike the reference items, this record carries
        /// no decimal-place count for it.
        /// </summary>
        public decimal Menge { get; set; }
        public string Mengeneinheit { get; set; }
        public byte[] Timestamp { get; set; }

        // PROTECTED REGION ID(68321253) START PublicPropertiesRegion
        // PROTECTED REGION END 
        #endregion
    }
}
