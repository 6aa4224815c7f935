/*
 * One stock movement of a shipping unit: source and target storage places by id and name, date,
 * movement kind, stock effect and status, the article and variant, and the quantity both in base
 * units and in storage units with their decimal places. Three properties carry a column-name
 * attribute because their database column names differ in casing from the property names.
 */
using System;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten
{
    public class VersandeinheitLagerbewegungenItem
    {
        #region Private Fields
        private readonly ParameterBag _bag;
        // PROTECTED REGION ID(68321253) START PrivateFieldsRegion
        // PROTECTED REGION END 
        #endregion

        #region Constructors
        public VersandeinheitLagerbewegungenItem()
        {
            _bag = new ParameterBag();
        }
        #endregion

        #region Public Properties
        public ParameterBag Bag
        {
            get { return _bag; }
        }
        public int BuchungsId { get; set; }
        public int LagerjobId { get; set; }
        /// <summary>
        /// Maps this property to the column "HerkunftsLPKennung". The attribute is written as
        /// Shared.Data.SqlColumnNameProperty and resolves through the enclosing belnetor namespace,
        /// since the file imports no namespace for it.
        /// </summary>
        [Shared.Data.SqlColumnNameProperty("HerkunftsLPKennung")]
        public int HerkunftsLpKennung { get; set; }
        public string HerkunftsLagerplatz { get; set; }
        [Shared.Data.SqlColumnNameProperty("ZielLPKennung")]
        public int ZielLpKennung { get; set; }
        public string ZielLagerplatz { get; set; }
        public DateTime Bewegungsdatum { get; set; }
        public string Bewegungsart { get; set; }
        /// <summary>
        /// Bestandswirkung and Status are stored as raw short codes. Their meanings are not defined
        /// in this type.
        /// </summary>
        public short Bestandswirkung { get; set; }
        public short Status { get; set; }
        public string Artikelnummer { get; set; }
        [Shared.Data.SqlColumnNameProperty("AuspraegungID")]
        public int AuspraegungId { get; set; }
        public string ArtikelMatchcode { get; set; }
        public string AuspraegungText { get; set; }
        /// <summary>
        /// The movement quantity is held twice, once in Basismengeneinheit and once in
        /// Lagermengeneinheit. Each has its own decimal-place count in DezimalstellenBasis and
        /// DezimalstellenLager.
        /// </summary>
        public decimal MengeBasis { get; set; }
        public decimal MengeLager { get; set; }
        public string Basismengeneinheit { get; set; }
        public short DezimalstellenBasis { get; set; }
        public string Lagermengeneinheit { get; set; }
        public short DezimalstellenLager { get; set; }
        public byte[] Timestamp { get; set; }

        // PROTECTED REGION ID(68321253) START PublicPropertiesRegion
        // PROTECTED REGION END 
        #endregion
    }
}
