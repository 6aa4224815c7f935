/*
 * One feedback record attached to a shipping unit, with type and status codes, creation date,
 * message texts, the article and variant, the quantity in storage units with its decimal places,
 * and the storage place by id and name.
 */
using System;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten
{
    public class VersandeinheitRueckmeldungenItem
    {
        #region Private Fields
        private readonly ParameterBag _bag;
        // PROTECTED REGION ID(68321253) START PrivateFieldsRegion
        // PROTECTED REGION END 
        #endregion

        #region Constructors
        public VersandeinheitRueckmeldungenItem()
        {
            _bag = new ParameterBag();
        }
        #endregion

        #region Public Properties
        public ParameterBag Bag
        {
            get { return _bag; }
        }
        public int RueckmeldungId { get; set; }
        /// <summary>
        /// Typ and Status are raw short codes. This type defines no meanings for them.
        /// </summary>
        public short Typ { get; set; }
        public int FaBelId { get; set; }
        public DateTime? DatumErstellt { get; set; }
        public string Meldung { get; set; }
        public string Text { get; set; }
        public short Status { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public string ArtikelMatchcode { get; set; }
        public string AuspraegungText { get; set; }
        /// <summary>
        /// Menge is expressed in Lagermengeneinheit with DezimalstellenLager decimal places.
        /// </summary>
        public decimal Menge { get; set; }
        public string Lagermengeneinheit { get; set; }
        public short DezimalstellenLager { get; set; }
        /// <summary>
        /// The storage place appears twice: as PlatzId and as the display text Lagerplatz.
        /// </summary>
        public int PlatzId { get; set; }
        public string Lagerplatz { get; set; }
        public byte[] Timestamp { get; set; }
        // PROTECTED REGION ID(68321253) START PublicPropertiesRegion
        // PROTECTED REGION END 
        #endregion
    }
}
