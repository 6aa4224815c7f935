/*
 * One tracking event of a shipping unit. Each event type, main id, detail id and originator
 * appears as a raw value next to its display text, along with user, two dates, the stock effect,
 * the article and the quantity with its unit.
 */
using System;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten
{
    public class VersandeinheitTrackingItem
    {
        #region Private Fields
        private readonly ParameterBag _bag;
        // PROTECTED REGION ID(68321253) START PrivateFieldsRegion
        // PROTECTED REGION END 
        #endregion

        #region Constructors
        public VersandeinheitTrackingItem()
        {
            _bag = new ParameterBag();
        }
        #endregion

        #region Public Properties
        public ParameterBag Bag
        {
            get { return _bag; }
        }
        public int TrackingID { get; set; }
        public long Versandeinheit { get; set; }
        public short Belegjahr { get; set; }
        public int StID { get; set; }
        /// <summary>
        /// EventTyp is numeric, and EventTypDetaliert holds its text. That spelling is the
        /// property's real name.
        /// </summary>
        public int EventTyp { get; set; }
        /// <summary>
        /// The main id and detail id are nullable, so an event may lack them. The matching
        /// ...Bezeichnung texts describe them.
        /// </summary>
        public int? EventHauptId { get; set; }
        public int? EventDetailiertId { get; set; }
        public string Benutzer { get; set; }
        public DateTime? Datum { get; set; }
        public DateTime? AppDatum { get; set; }
        public string EventBezeichnung { get; set; }
        public string EventTypDetaliert { get; set; }
        public string EventHauptIdBezeichnung { get; set; }
        public string EventDetailiertIdBezeichnung { get; set; }
        /// <summary>
        /// The stock effect is nullable, unlike the short codes on the other item types, so an
        /// event may have none.
        /// </summary>
        public short? LagerWirkung { get; set; }
        public string Artikelnummer { get; set; }
        public decimal Menge { get; set; }
        public string Mengeneinheit { get; set; }
        /// <summary>
        /// The originator is given by a numeric type plus text ids for the main originator and the
        /// machine, with VerursacherBezeichnung as its display name.
        /// </summary>
        public int VerursacherTyp { get; set; }
        public string VerursacherTypDetaliert { get; set; }
        public string VerursacherHauptId { get; set; }
        public string VerursacherMaschineId { get; set; }
        public string VerursacherBezeichnung { get; set; }
        public byte[] Timestamp { get; set; }

        // PROTECTED REGION ID(68321253) START PublicPropertiesRegion
        // PROTECTED REGION END 
        #endregion
    }
}
