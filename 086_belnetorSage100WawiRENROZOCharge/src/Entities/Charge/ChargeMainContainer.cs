/*
 * Wraps a ChargeItem as the root of a charge view: it holds the charge's own values and user
 * fields, two separate ParameterBags and fifteen child lists for related records. Every instance
 * passes through a private constructor that creates the bags and the lists, then either copies a
 * ChargeItem or loads the user field definitions for a mandant. The lists are get-only, so callers
 * fill them but cannot replace them, and CopyValues never touches them. AbaArtikelCharge and
 * GetKey build a text key from article, AuspraegungId and charge.
 */
using belnetor.RENROZO.Chargen;
using belnetor.Shared.Data;
using UserDefinedField = belnetor.Shared.Data.UserDefinedField;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge
{
    /// <summary>
    /// Wrapper for ChargeItem in belnetor.RVB.
    /// </summary>
    public class ChargeMainContainer : belnetor.RENROZO.Chargen.ChargeItem
    {
        private readonly ParameterBag _bag;
        private readonly ParameterBag _garritixProperties;

        /// <summary>
        /// Private so every instance passes through it: all lists exist from the start and are
        /// never null, even for a container built from a ChargeItem that carries no child data.
        /// </summary>
        private ChargeMainContainer()
        {
            _bag = new ParameterBag();
            _garritixProperties = new ParameterBag();
            Analysen = new List<ChargeAnalysenItem>();
            ReferenzenEk = new List<ChargeReferenzenEkVkItem>();
            ReferenzenVk = new List<ChargeReferenzenEkVkItem>();
            Kommissionierungen = new List<ChargeKommissionierungItem>();
            Lagerbewegungen = new List<ChargeLagerbewegungenItem>();
            Sperrgruende = new List<ChargeSperrgrundItem>();
            Sonderfreigaben = new List<ChargeSonderfreigabeItem>();
            Seriennummern = new List<ChargeSeriennummernItem>();
            Versandeinheiten = new List<ChargeVersandeinheitenItem>();
            WareneinsatzIn = new List<WareneinsatzItem>();
            WareneinsatzOut = new List<WareneinsatzItem>();
            SerienNrWareneinsatzIn = new List<ChargeSerienNrWareneinsatzItem>();
            SerienNrWareneinsatzOut = new List<ChargeSerienNrWareneinsatzItem>();
            VerpackVOrder = new List<ChargeVerpackungVOrderItem>();
            VerpackVStatistik = new List<ChargeVerpackungVStatistikItem>();
        }

        /// <summary>
        /// Constructor initializing the class with the passed item.
        /// </summary>
        public ChargeMainContainer(belnetor.RENROZO.Chargen.ChargeItem item)
            : this()
        {
            // This path loads no user field definitions; the field collection comes from item
            // through CopyValues.
            CopyValues(item);
        }

        /// <summary>
        /// Constructor initializing the user defined fields based on the passed mandant.
        /// </summary>
        /// <param name="man">the mandant used to initialize the entity</param>
        public ChargeMainContainer(Mandant man)
            : this()
        {
            // Only loads the user field definitions; the charge values stay unset until CopyValues
            // is called.
            InitUserFields(man);
        }

        public ParameterBag Bag { get { return _bag; } }
        /// <summary>
        /// A second bag, separate from Bag, that keeps GARRITIX-related properties apart from the
        /// general parameters.
        /// </summary>
        public ParameterBag GarritixProperties { get { return _garritixProperties; } }

        /// <summary>
        /// Static and writable, so one value is shared by every instance in the process.
        /// </summary>
        public static bool SupportsUserFields = true;

        public string AbaArtikelCharge
        {
            // Built with GetKey on every read, so the key always reflects the current Artikel,
            // AuspraegungId and Charge.
            get { return GetKey(Artikel, AuspraegungId, Charge); }
        }

        /// <summary>
        /// try to convert only on wpf.
        /// </summary>
        public string AuspraegungText { get; set; }

        public string Matchcode { get; set; }

        public string Sonderfreigabe { get; set; }

        public string SperrgrundKommentar { get; set; }

        public decimal? UserFertigungsmenge { get; set; }

        public IList<ChargeAnalysenItem> Analysen { get; }

        public IList<ChargeReferenzenEkVkItem> ReferenzenEk { get; }

        public IList<ChargeReferenzenEkVkItem> ReferenzenVk { get; }

        public IList<ChargeKommissionierungItem> Kommissionierungen { get; }

        public IList<ChargeLagerbewegungenItem> Lagerbewegungen { get; }

        public IList<ChargeSperrgrundItem> Sperrgruende { get; }

        public IList<ChargeSonderfreigabeItem> Sonderfreigaben { get; }

        public IList<ChargeSeriennummernItem> Seriennummern { get; }

        public IList<ChargeVersandeinheitenItem> Versandeinheiten { get; }

        public IList<WareneinsatzItem> WareneinsatzIn { get; }

        public IList<WareneinsatzItem> WareneinsatzOut { get; }
        
        public IList<ChargeSerienNrWareneinsatzItem> SerienNrWareneinsatzIn { get; }

        public IList<ChargeSerienNrWareneinsatzItem> SerienNrWareneinsatzOut { get; }
        
        public IList<ChargeVerpackungVOrderItem> VerpackVOrder { get; }
        
        public IList<ChargeVerpackungVStatistikItem> VerpackVStatistik { get; }


        /// <summary>
        /// Get an key value created out of the passed arguments.
        /// </summary>
        public static string GetKey(string artikel, int auspraegngId, string charge)
        {
            // Joins the three parts with "::": artikel "A100", id 3 and charge "C7" give
            // "A100::3::C7"; a null string becomes an empty part.
            return string.Format("{0}::{1}::{2}", artikel, auspraegngId, charge);
        }

        public void CopyValues(belnetor.RENROZO.Chargen.ChargeItem item)
        {
            // Any failure is written to TraceLog and rethrown, so the caller still receives the
            // original exception.
            try
            {
                //Copy base members
                Mandant = item.Mandant;
                Artikel = item.Artikel;
                AuspraegungId = item.AuspraegungId;
                Charge = item.Charge;
                Verfallsdatum = item.Verfallsdatum;
                Langtext = item.Langtext;
                abaFreigabeStatus = item.abaFreigabeStatus;
                Timestamp = item.Timestamp;

                // If this container has no user fields yet, it takes a clone of the source's whole
                // collection; otherwise it keeps its own definitions and copies only the values,
                // matched by field name.
                if (item.UserDefinedFields.Any())
                {
                    if (!UserDefinedFields.Any())
                    {
                        UserDefinedFields = item.UserDefinedFields.Clone();
                    }
                    else
                    {
                        foreach (UserDefinedField udf in item.UserDefinedFields)
                        {
                            try
                            {
                                // An exception while looking up or setting one field is ignored,
                                // so the loop goes on with the remaining fields.
                                UserDefinedFields[udf.Field].Value = udf.Value;
                            }
                            catch
                            {
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Loads the definitions for UserDefinedFieldsClassName through the mandant's main device,
        /// using its current connection and transaction, and replaces any collection already
        /// assigned.
        /// </summary>
        private void InitUserFields(Mandant man)
        {
            UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(
                man.MainDevice.RealConnection(),
                man.MainDevice.RealTransaction(),
                UserDefinedFieldsClassName);
        }
    }
}
