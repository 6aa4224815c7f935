/*
 * Holds the quantities of one shipping-unit position in base, trade and consumer units, each with
 * its decimal places and conversion factors, plus the position's batch and serial-number entries.
 * It turns those entries into display texts: ToChargenText passes each batch's Charge and Menge to
 * ChargeHelper, and ToSeriennummernText joins the serial numbers. The parameterless constructor
 * creates the bag and both lists empty, and every other constructor chains to it, so a fresh
 * instance can produce both texts at once. The two nested entry classes follow the same pattern,
 * each with its own bag that serializers skip.
 */
using belnetor.Shared.FromSage;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Data;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using belnetor.RENROZO.Chargen;
using belnetor.Shared;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using ArtikelMengenart = belnetor.Shared.FromSage.ArtikelMengenart;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition
{
    public class VersandeinheitMengenPosition
    {
        #region Private Fields
        private readonly ParameterBag _bag;
        // PROTECTED REGION ID(68321253) START PrivateFieldsRegion
        // PROTECTED REGION END 
        #endregion

        #region Constructors
        public VersandeinheitMengenPosition()
        {
            _bag = new ParameterBag();
            // Both lists start empty rather than null. ToChargenText and ToSeriennummernText
            // enumerate them directly, so a caller replacing them through the public setters must
            // keep them non-null.
            Chargen = new List<VersandeinheitMengenPositionCharge>();
            Seriennummern = new List<VersandeinheitMengenPositionSeriennummer>();
        }
        /// <summary>
        /// The Mandant argument is not read. This builds the same empty state as the parameterless
        /// constructor.
        /// </summary>
        public VersandeinheitMengenPosition(Mandant man)
            : this()
        {
    
        }
        #endregion

        #region Public Properties

        /// <summary>
        /// Returning false tells serializers that honour the ShouldSerialize naming pattern, such
        /// as XmlSerializer and Json.NET, to leave Bag out of the output.
        /// </summary>
        public bool ShouldSerializeBag()
        {
            return false;
        }

        public ParameterBag Bag
        {
            get { return _bag; }
        }
        public string CollectionKey { get; set; }
        public bool DialogGespeichert { get; set; }
        public string MengenPositionJson { get; set; }
        public string MengenPositionJsonResult { get; set; }
        /// <summary>
        /// MengeBasis has no nullable counterpart, unlike the trade-unit and consumer-unit
        /// quantities below. Its decimal places are kept separately in MengeBasisNks.
        /// </summary>
        public decimal MengeBasis { get; set; }
        public short MengeBasisNks { get; set; }
        /// <summary>
        /// ArtikelMengenart resolves through the using alias to
        /// belnetor.Shared.FromSage.ArtikelMengenart, not to any same-named type from the other
        /// imported namespaces.
        /// </summary>
        public ArtikelMengenart? MengeartHandelseinheit { get; set; }
        public short? MengeartVerbrauchereinheit { get; set; }
        public decimal? MengeHandelseinheiten { get; set; }
        public decimal? MengeVerbrauchereinheiten { get; set; }
        public string MEHandelseinheit { get; set; }
        public string MEVerbrauchereinheit { get; set; }
        public decimal? MengeVerbrauchereinheitenJeHandelseinheit { get; set; }
        public short MengeHandelseinheitNks { get; set; }
        public short MengeVerbrauchereinheitNks { get; set; }
        public decimal? MengeHandelseinheitUmrechnung { get; set; }
        /// <summary>
        /// This factor is a double while the trade-unit factor above is a decimal, so arithmetic
        /// that mixes the two needs an explicit conversion.
        /// </summary>
        public double? MengeVerbrauchereinheitUmrechnung { get; set; }
        public IList<VersandeinheitMengenPositionCharge> Chargen { get; set; }
        public IList<VersandeinheitMengenPositionSeriennummer> Seriennummern { get; set; }
        /// <summary>
        /// These flags and texts are plain stored values. Nothing here derives them from the lists,
        /// and the To...Text methods below return their results without writing them into
        /// ChargenText or SeriennummernText.
        /// </summary>
        public bool MitChargen { get; set; }
        public bool MitSeriennummern { get; set; }
        public string ChargenText { get; set; }
        public string SeriennummernText { get; set; }

        // PROTECTED REGION ID(68321253) START PublicPropertiesRegion
        // PROTECTED REGION END 
        #endregion

        #region Public Methods
        // PROTECTED REGION ID(68321253) START OverrideMembersRegion
        public string ToChargenText()
        {
            var chargenCollection = new ChargePositionItemCollection();
            // Each batch entry becomes one ChargePositionItem that carries only Charge and Menge.
            // MengeNks and any other entry data are not passed on.
            Chargen.ForEach(p => chargenCollection.Add(new ChargePositionItem { Charge = p.Charge, Menge = p.Menge }));

            // All formatting of the batch text, including the effect of the true argument, is left
            // to ChargeHelper.ToChargenText.
            return ChargeHelper.ToChargenText(chargenCollection, true);
        }
        public string ToSeriennummernText()
        {
            var seriList = new List<string>();
            // Null, empty and whitespace-only serial numbers are dropped, and duplicates are kept.
            // For example, "A1", " ", null and "B2" give "A1;B2", and an empty list gives an empty
            // string.
            Seriennummern.Where(s => !string.IsNullOrWhiteSpace(s.Seriennummer)).ForEach(p => seriList.Add(p.Seriennummer));

            return string.Join(";", seriList);
        }

        #endregion

        #region Events Implementation
        #endregion
    }

    /// <summary>
    /// One batch entry of a quantity position. Charge and Menge come from ChargenEntry's base type
    /// ChargenEintrag, because ToChargenText reads them. This class adds MengeNks for the
    /// quantity's decimal places.
    /// </summary>
    public class VersandeinheitMengenPositionCharge : ChargenEintrag
    {
        #region Private Fields
        private readonly ParameterBag _bag;
        // PROTECTED REGION ID(68321253) START PrivateFieldsRegion
        // PROTECTED REGION END 
        #endregion

        #region Constructors
        public VersandeinheitMengenPositionCharge()
        {
            _bag = new ParameterBag();
        }
 
        public VersandeinheitMengenPositionCharge(Mandant man)
            : this()
        {
        }

        #endregion

        #region Public Properties
        public ParameterBag Bag
        {
            get { return _bag; }
        }
        public bool ShouldSerializeBag()
        {
            return false;
        }
        public short MengeNks { get; set; }
        // PROTECTED REGION ID(68321253) START PublicPropertiesRegion
        // PROTECTED REGION END 
        #endregion
    }

    /// <summary>
    /// One serial-number entry of a quantity position. ToSeriennummernText ignores an entry whose
    /// Seriennummer is blank.
    /// </summary>
    public class VersandeinheitMengenPositionSeriennummer
    {
        #region Private Fields
        private readonly ParameterBag _bag;
        // PROTECTED REGION ID(68321253) START PrivateFieldsRegion
        // PROTECTED REGION END 
        #endregion

        #region Constructors
        public VersandeinheitMengenPositionSeriennummer()
        {
            _bag = new ParameterBag();
        }
        public VersandeinheitMengenPositionSeriennummer(Mandant man)
            : this()
        {
        }
        #endregion

        #region Public Properties
        public ParameterBag Bag
        {
            get { return _bag; }
        }
        public bool ShouldSerializeBag()
        {
            return false;
        }
        public string Seriennummer { get; set; }
        // PROTECTED REGION ID(68321253) START PublicPropertiesRegion
        // PROTECTED REGION END 
        #endregion
    }
}
