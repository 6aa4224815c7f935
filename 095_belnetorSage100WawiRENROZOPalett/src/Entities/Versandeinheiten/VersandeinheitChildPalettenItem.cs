/*
 * One child pallet listed under a shipping unit, identified by Versandeinheit together with
 * Belegjahr, with display-formatted numbers, its production date and its production order number.
 * VersandeinheitMainContainer collects these in ChildPaletten.
 */
using System;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten
{
    public class VersandeinheitChildPalettenItem
    {
        #region Private Fields
        private readonly ParameterBag _bag;
        // PROTECTED REGION ID(68321253) START PrivateFieldsRegion
        // PROTECTED REGION END 
        #endregion

        #region Constructors
        public VersandeinheitChildPalettenItem()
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
        /// The number alone is not a key. Combined with Belegjahr it forms the same pair that
        /// VersandeinheitMainContainer.GetKey turns into "number:year".
        /// </summary>
        public long Versandeinheit { get; set; }
        public short Belegjahr { get; set; }
        public string VersandeinheitFormatiert { get; set; }
        /// <summary>
        /// This is a second formatted identifier kept next to VersandeinheitFormatiert. Both are
        /// text for display, not keys.
        /// </summary>
        public string PalIdFormatiert { get; set; }
        public DateTime? Herstellungsdatum { get; set; }
        public int? ProdAuftragNr { get; set; }
        public byte[] Timestamp { get; set; }

        // PROTECTED REGION ID(68321253) START PublicPropertiesRegion
        // PROTECTED REGION END 
        #endregion
    }
}
