/*
 * Two public constructors build a VersandeinheitMainContainer, and both first run the private
 * constructor that creates the two bags and the nine empty lists. One copies an existing
 * PaletteItem through CopyValues. The other loads the user-defined field set for a Mandant and
 * leaves the header at its defaults. CopyValues copies properties by reflection, then resets five
 * display and release fields to null and merges the item's user-defined field values. GetKey
 * builds the "number:year" text that AbaVersandeinheitBelegjahr exposes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Engine;
using belnetor.RENROZO.Paletten;
using belnetor.Shared;
using belnetor.Shared.Tools;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten
{
    /// <summary>
    /// Full view of one shipping unit: the header from PaletteItem plus positions, references,
    /// movements, feedback, picking, child pallets and tracking. The lists are get-only and created
    /// in the constructor, so they are never null and are filled in place.
    /// </summary>
    public class VersandeinheitMainContainer : PaletteItem
    {
        #region Private Fields
        private readonly ParameterBag _bag;
        /// <summary>
        /// A second bag, separate from Bag, exposed read-only as GarritixProperties. The reference
        /// is fixed, but its contents stay changeable.
        /// </summary>
        private readonly ParameterBag _garritixProperties;
        // PROTECTED REGION ID(68321253) START PrivateFieldsRegion
        // PROTECTED REGION END 
        #endregion

        #region Constructors
        private VersandeinheitMainContainer()
        {
            // The constructor is private, so every instance goes through one of the public
            // constructors. By itself it sets up only empty state and loads no user fields.
            _bag = new ParameterBag();
            _garritixProperties = new ParameterBag();

            Positionen = new List<VersandeinheitPositionContainer>();
            ReferenzenEk = new List<VersandeinheitReferenzenEkVkItem>();
            ReferenzenVk = new List<VersandeinheitReferenzenEkVkItem>();
            Lagerbewegungen = new List<VersandeinheitLagerbewegungenItem>();
            Rueckmeldungen = new List<VersandeinheitRueckmeldungenItem>();
            KommissionierungIn = new List<VersandeinheitKommissionierungInOutItem>();
            KommissionierungOut = new List<VersandeinheitKommissionierungInOutItem>();
            ChildPaletten = new List<VersandeinheitChildPalettenItem>();
            Tracking = new List<VersandeinheitTrackingItem>();
        }

        /// <summary>
        /// No user-field set is loaded from a Mandant here. CopyValues takes the item's fields
        /// instead, cloning them when this container has none yet.
        /// </summary>
        public VersandeinheitMainContainer(PaletteItem item) : this()
        {
            CopyValues(item);
        }

        /// <summary>
        /// Only the user-field definitions are loaded. The header properties and all lists stay at
        /// their defaults.
        /// </summary>
        public VersandeinheitMainContainer(Mandant man) : this()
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
        public DateTime? Herstellungsdatum { get; set; }
        public string HergestelltVon { get; set; }
        public string HergestelltVonBenutzer { get; set; }
        public DateTime? Freigabedatum { get; set; }
        public string FreigegebenVon { get; set; }
        public int? ProdAuftragNr { get; set; }
        public string MaschinenNr { get; set; }
        public DateTime? RFIDGeprueftDatum { get; set; }
        public int? SchichtID { get; set; }
        public Guid GUID { get; set; }
        public short? Schichtart { get; set; }
        public short? Schichtnummer { get; set; }
        public string Kunde { get; set; }
        public string KundeMatchcode { get; set; }
        public string Lieferant { get; set; }
        public string LieferantMatchcode { get; set; }
        public string Langtext { get; set; }
        public FreigabeStatus FreigabeStatus { get; set; }
        public bool IstGeloescht { get; set; }
        public bool IstInBestand { get; set; }
        public bool Aktiv { get; set; }
        /// <summary>
        /// The key is computed on every read and never stored. For example, Versandeinheit 1200 and
        /// Belegjahr 7 give "1200:7".
        /// </summary>
        public string AbaVersandeinheitBelegjahr => GetKey(Versandeinheit, Belegjahr);
        public string LagerplatzKurzbezeichnung { get; set; }
        public string LagerplatzBezeichnung { get; set; }
        public string FreigabeStatusShow { get; set; }
        public string FreigabeStatusShowLong { get; set; }
        public string LadungstraegerText { get; set; }
        public string LagentrennerText { get; set; }
        public int? Sonderfreigabe { get; set; }
        public string SperrgrundKommentar { get; set; }
        /// <summary>
        /// This is a property separate from RFIDGeprueftDatum above, despite the similar name. Each
        /// is set on its own.
        /// </summary>
        public DateTime? RfidGeprueftDatum { get; set; }
        public bool RfidChecked { get; set; }
        public string RfidFilterValue { get; set; }
        public string RfidHeader { get; set; }
        public string RfidPartition{ get; set; }
        public string RfidCompanyPrefix{ get; set; }
        public string RfidSerialNr{ get; set; }
        public string RfidUnallocated{ get; set; }

        public IList<VersandeinheitPositionContainer> Positionen { get; }
        public IList<VersandeinheitReferenzenEkVkItem> ReferenzenEk { get; }
        public IList<VersandeinheitReferenzenEkVkItem> ReferenzenVk { get; }
        public IList<VersandeinheitLagerbewegungenItem> Lagerbewegungen { get; }
        public IList<VersandeinheitRueckmeldungenItem> Rueckmeldungen { get; }
        public IList<VersandeinheitKommissionierungInOutItem> KommissionierungIn { get; }
        public IList<VersandeinheitKommissionierungInOutItem> KommissionierungOut { get; }
        public IList<VersandeinheitChildPalettenItem> ChildPaletten { get; }
        public IList<VersandeinheitTrackingItem> Tracking { get; }
        /// <summary>
        /// This is a static field shared by every instance, and it is writable.
        /// VersandeinheitPositionContainer declares its own field with the same name.
        /// </summary>
        public static bool SupportsUserFields = true;

        // PROTECTED REGION ID(68321253) START PublicPropertiesRegion
        // PROTECTED REGION END 
        #endregion

        #region Public Methods
        // PROTECTED REGION ID(68321253) START OverrideMembersRegion

        public static string GetKey(long versandeinheit, int belegjahr)
        {
            // Integer formatting adds no group separators, so 12000 and 3 give "12000:3". The
            // colon splits the pair unambiguously, because neither part contains one.
            return string.Format("{0}:{1}", versandeinheit, belegjahr);
        }

        public void CopyValues(PaletteItem item)
        {
            try
            {
                // The reflection copy runs first, so the resets below override whatever it brought
                // over for those five properties.
                ReflectionHelper.CopyProperties(item, this);

                // After the copy these display and release values are null regardless of the
                // source item. Code that needs them has to fill them in afterwards.
                LagerplatzKurzbezeichnung = null;
                FreigabeStatusShow = null;
                FreigabeStatusShowLong = null;

                Sonderfreigabe = null;
                SperrgrundKommentar = null;

                /*------------- UserFields -----------------*/
                if (item.UserDefinedFields.Any())
                {
                    // This branch runs only when the item has user fields; with none, this
                    // container's fields stay as they were. If this container has no fields yet,
                    // it takes the item's fields through Clone().
                    if (!UserDefinedFields.Any())
                    {
                        UserDefinedFields = item.UserDefinedFields.Clone();
                    }
                    else
                    {
                        // Values are copied field by field, keyed by uf.Field. An exception from
                        // looking up or setting one field is swallowed, so one unmatched field
                        // cannot stop the rest.
                        foreach (var uf in item.UserDefinedFields)
                        {
                            try
                            {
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
                // The exception is logged and then rethrown with its original stack trace. The
                // properties copied before the failure stay set.
                TraceLog.LogException(ex);
                throw;
            }
        }
        private void InitUserFields(Mandant man)
        {
            // Reads the field definitions through the Mandant's main device connection and
            // transaction, keyed by UserDefinedFieldsClassName. That name is not declared in this
            // class.
            UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), UserDefinedFieldsClassName);
        }

        #endregion
    }
}
