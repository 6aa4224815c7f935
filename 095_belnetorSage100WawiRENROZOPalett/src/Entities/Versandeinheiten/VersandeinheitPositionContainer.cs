/*
 * Wraps one pallet position for editing and display: it extends PalPosReferenceItem with article,
 * variant, quantity-unit and batch/serial display fields. The (Mandant, PalettePosItem)
 * constructor chains through the Mandant constructor, which loads the user-field definitions
 * first; CopyValues then copies the item's properties and merges its user-field values into that
 * set. Unlike VersandeinheitMainContainer.CopyValues, it clears no fields after the reflection
 * copy. Instead it sets three quantity fields by hand.
 */
using belnetor.Shared.FromSage;
using System;
using System.Linq;
using belnetor.RENROZO.Paletten;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.Tools;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using ArtikelMengenart = belnetor.Shared.FromSage.ArtikelMengenart;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten
{
    public class VersandeinheitPositionContainer : PalPosReferenceItem
    {
        #region Private Fields
        private readonly ParameterBag _bag;
        private readonly ParameterBag _garritixProperties;
        // PROTECTED REGION ID(68321253) START PrivateFieldsRegion
        // PROTECTED REGION END 
        #endregion

        #region Constructors
        public VersandeinheitPositionContainer()
        {
            // This constructor loads no user fields. UserDefinedFields keeps whatever the base
            // type provides.
            _bag = new ParameterBag();
            _garritixProperties = new ParameterBag();
        }
        /// <summary>
        /// Konstruktor mit einer abgeleiteten PalettenPositionsklasse.
        /// </summary>
        /// <param name="item">Auf dieser Instanz basierend wird dieser Container erzeugt. So wird z.B. der Bestand oder andere im übergeordneten
        /// Container ermittelte Eigenschaften für die effiziente Weiterverarbeitung vorgehalten.</param>
        public VersandeinheitPositionContainer(Mandant man, PalettePosItem item)
            : this(man)
        {
            // Because this(man) runs first, UserDefinedFields is already loaded when CopyValues
            // runs. If that set is non-empty, the item's values are copied field by field rather
            // than cloned.
            CopyValues(item);
        }

        public VersandeinheitPositionContainer(Mandant man) : this()
        {
            InitUserFields(man);
        }

        #endregion

        #region Public Properties

        public ParameterBag Bag
        {
            get { return _bag; }
        }
        public ParameterBag GarritixProperties
        {
            get { return _garritixProperties; }
        }
        public string Position { get; set; }
        /// <summary>
        /// TmpDialogData and Position are plain strings. Nothing in this class fills or reads them.
        /// </summary>
        public string TmpDialogData { get; set; }
        public string AuspraegungText { get; set; }
        public bool MitChargen { get; set; }
        public bool MitSeriennummern { get; set; }
        public string ChargenText { get; set; }
        public string SeriennummernText { get; set; }
        public int? ReferenzStID { get; set; }
        public string Artikelnummer { get; set; }
        public int? AuspraegungID { get; set; }
        public string Bezeichnung1 { get; set; }
        public string Bezeichnung2 { get; set; }
        /// <summary>
        /// ArtikelMengenart is the alias for belnetor.Shared.FromSage.ArtikelMengenart. CopyValues
        /// assigns this property by explicit cast, not through the reflection copy.
        /// </summary>
        public ArtikelMengenart? MengeartHandelseinheit { get; set; }
        public short? MengeartVerbrauchereinheit { get; set; }
        public decimal? MengeHandelseinheiten { get; set; }
        public decimal? MengeVerbrauchereinheiten { get; set; }
        public string MEHandelseinheit { get; set; }
        public string MEVerbrauchereinheit { get; set; }
        public decimal? MengeVerbrauchereinheitenJeHandelseinheit { get; set; }
        public short MengeBasisNks { get; set; }
        public short MengeHandelseinheitNks { get; set; }
        public short MengeVerbrauchereinheitNks { get; set; }
        public decimal? MengeHandelseinheitUmrechnung { get; set; }
        /// <summary>
        /// This factor is a double while the trade-unit factor is a decimal, so calculations that
        /// combine them need an explicit conversion.
        /// </summary>
        public double? MengeVerbrauchereinheitUmrechnung { get; set; }
        /// <summary>
        /// This is a static, writable flag shared by all instances, separate from the one in
        /// VersandeinheitMainContainer.
        /// </summary>
        public static bool SupportsUserFields = true;

        // PROTECTED REGION ID(68321253) START PublicPropertiesRegion
        // PROTECTED REGION END 

        #endregion

        #region Public Methods
        // PROTECTED REGION ID(68321253) START OverrideMembersRegion
        public void CopyValues(PalettePosItem item)
        {
            try
            {
                // The reflection copy goes first, so the three assignments below override anything
                // it set for those properties.
                ReflectionHelper.CopyProperties(item, this);

                // The item's value is cast to this class's ArtikelMengenart?. A null on the item
                // stays null here.
                MengeartHandelseinheit = (ArtikelMengenart?)item.MengeartHandelseinheit;
                MengeartVerbrauchereinheit = item.MengeartVerbrauchereinheit;
                // The item's MengeBasisNKS is nullable, while this property is not, so null
                // becomes 0. For example, null gives 0 and 3 gives 3.
                MengeBasisNks = item.MengeBasisNKS ?? 0;

                /*------------- UserFields -----------------*/
                if (item.UserDefinedFields.Any())
                {
                    // This merge works like the one in VersandeinheitMainContainer. The container
                    // clones the item's fields when its own set is empty, and otherwise copies
                    // values field by field.
                    if (!UserDefinedFields.Any())
                    {
                        UserDefinedFields = item.UserDefinedFields.Clone();
                    }
                    else
                    {
                        foreach (var uf in item.UserDefinedFields)
                        {
                            try
                            {
                                // An exception for a single field is swallowed, so the other
                                // fields are still copied and this container keeps its own field
                                // set.
                                UserDefinedFields[uf.Field].Value = uf.Value;
                            }
                            catch
                            {
                                // ignored
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The exception is logged and rethrown unchanged, so callers see the original
                // exception while some properties may already be copied.
                TraceLog.LogException(ex);
                throw;
            }
        }
        private void InitUserFields(Mandant man)
        {
            // Uses the Mandant's main device connection and transaction with the inherited
            // UserDefinedFieldsClassName.
            UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), UserDefinedFieldsClassName);
        }

        #endregion

        #region Events Implementation
        #endregion
    }
}
