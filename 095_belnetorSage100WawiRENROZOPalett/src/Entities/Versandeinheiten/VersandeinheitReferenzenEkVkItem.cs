/*
 * One purchase or sales document reference of a shipping unit, with document and position ids,
 * recipient, document type, date, year, number and the referenced quantity.
 * VersandeinheitMainContainer holds these in two lists, ReferenzenEk and ReferenzenVk. IstEinkauf
 * marks which side an item belongs to, and Belegjahr belongs to the document, while
 * VersandeinheitBelegjahr pairs with Versandeinheit.
 */
using System;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten
{
    public class VersandeinheitReferenzenEkVkItem
    {
        #region Private Fields
        private readonly ParameterBag _bag;
        // PROTECTED REGION ID(68321253) START PrivateFieldsRegion
        // PROTECTED REGION END 
        #endregion

        #region Constructors
        public VersandeinheitReferenzenEkVkItem()
        {
            _bag = new ParameterBag();
        }
        #endregion

        #region Public Properties
        public ParameterBag Bag
        {
            get { return _bag; }
        }
        /// <summary>
        /// This flag and list membership in the main container both express the side. Code that
        /// fills the lists has to keep them consistent.
        /// </summary>
        public bool IstEinkauf { get; set; }
        public int BelId { get; set; }
        public int BelPosId { get; set; }
        public string A0Empfaenger { get; set; }
        public string A0Matchcode { get; set; }
        public string Belegart { get; set; }
        public DateTime? Belegdatum { get; set; }
        public short Belegjahr { get; set; }
        public string Belegnummer { get; set; }
        public string BelegnummerFormatiert { get; set; }
        public string Position { get; set; }
        public long Versandeinheit { get; set; }
        /// <summary>
        /// This year belongs to the shipping unit and goes with Versandeinheit. Belegjahr above is
        /// the document's own year.
        /// </summary>
        public short VersandeinheitBelegjahr { get; set; }
        public byte[] Timestamp { get; set; }
        /// <summary>
        /// The quantity is stated in Mengeneinheit, and MengeNks gives its decimal places.
        /// </summary>
        public decimal Menge { get; set; }
        public string Mengeneinheit { get; set; }
        public short MengeNks { get; set; }

        // PROTECTED REGION ID(68321253) START PublicPropertiesRegion
        // PROTECTED REGION END 
        #endregion
    }
}
