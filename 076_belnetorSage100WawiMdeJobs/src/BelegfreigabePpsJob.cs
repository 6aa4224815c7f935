/*
 * Releases MDE-captured production documents and prints them. Execute takes a waiting semaphore
 * named after the reference type, loads the production keys due for release in the configured view
 * and calls Process under the lock. Process looks up the target MDE document type once and builds
 * one builder for the whole run. For each key it fills in a default target, releases and prints.
 * Builder errors queue a mail to the document's creator and raise an exception that Process logs
 * and collects before continuing with the next key.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Entities;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Mde.Freigabe;
using belnetor.Sage100.Wawi.Mde.Freigabe.Builders;
using belnetor.Sage100.Wawi.Mde.Freigabe.Helpers;
using JetBrains.Annotations;
using Renlarex.Core.MultiUser;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Mde.Jobs
{
    /// <summary>
    /// Freigabe der PPS-Belege im Wawi Produktion
    /// </summary>
    public class BelegfreigabePpsJob : PrepareExecuteProcessBase
    {
        #region Constants

        public const string SemphoreAutoverarbeiten = "MDE-Belegfreigabe {0}";
        public const string SemaphorePpsbeleg = "{0}-Beleg: {1}";

        #endregion

        #region Fields

        /// <summary>
        /// Created once per Process call and shared by all keys. Unlike the purchase/sales release
        /// job, the config is not changed per key before the builder is built.
        /// </summary>
        private IMdeBuildFreigabe _builder;

        private readonly MdeBuildFreigabeConfig _mdeBuildFreigabeConfig;

        #endregion

        #region Properties

        public List<MdeFreigabeKey> MdeFreigabeKeys { get; } = new List<MdeFreigabeKey>();

        #endregion
        
        #region Constructors

        public BelegfreigabePpsJob(Mandant man, MdeBuildFreigabeConfig mdeBuildFreigabeConfig) : base(man)
        {
            _mdeBuildFreigabeConfig = mdeBuildFreigabeConfig;
            if (string.IsNullOrWhiteSpace(mdeBuildFreigabeConfig.ReferenzTypShortValue))
                throw new ArgumentNullException("Referenztyp (PPS) nicht angegeben.");
        }

        #endregion

        #region Methods public overrides

        public override void Execute()
        {
            using (Mandant.MultiUserServiceMain.AquireSemaphore(string.Format(SemphoreAutoverarbeiten, _mdeBuildFreigabeConfig.ReferenzTypShortValue), SemaphoreLockMode.Wait))
            {

                // The manual-quantity setting is not passed here; only the view selects the keys.
                MdeFreigabeKeys.AddRange(BelegfreigabeSage100Data.GetBelegeProduktion2Freigeben(Mandant, _mdeBuildFreigabeConfig.FreigabeSicht).ToList());

                if (!MdeFreigabeKeys.Any()) return;
                Process();

            }
        }

        #endregion
        
        #region Methods public

        public void Process()
        {
            Message.DoMeterInit(string.Format(Properties.Resources.InfoProcessingMdeFreigabe, _mdeBuildFreigabeConfig.ReferenzTypShortValue), MdeFreigabeKeys.Count);

            // Fetched once per run and used only for keys that arrive without their own
            // destination.
            var mdeBelegkennzeichenDestination = FreigabeHelper.GetFreigabeMdeBelegartenDestination(Mandant, _mdeBuildFreigabeConfig.ReferenzTypShortValue);

            _builder = MdeBuildFreigabeFactory.CreateMdeBuildFreigabe(Mandant, _mdeBuildFreigabeConfig);

            foreach (MdeFreigabeKey mdeFreigabeKey in MdeFreigabeKeys)
            {                
                try
                {
                    Validate(mdeFreigabeKey, mdeBelegkennzeichenDestination);
                    ProcessMdeKey(mdeFreigabeKey);
                    // Reached only when Validate and ProcessMdeKey returned normally, so failed
                    // keys are not printed.
                    _builder.Print();
                }
                catch (Exception ex)
                {
                    Errors.AppendException(ex);
                    TraceLog.LogError($"autom. Freigabe Produktion (FA {mdeFreigabeKey.BelIdList}): {ex.Message}");
                }
                Message.DoMeterUpdate();
            }

            Message.DoMeterRemove();
        }

        /// <summary>
        /// After queuing the mail, this throws an exception carrying the builder's error summary,
        /// which becomes the failure Process records.
        /// </summary>
        private void ProcessMdeKey(MdeFreigabeKey mdeFreigabeKey)
        {
            _builder.BelegFreigabe(mdeFreigabeKey);

            //Wenn Nachrichten vom Freigabe-Builder vorhanden sind, dann Versand der EMail und Exception
            if (!_builder.Errors.Any()) return;

            CreateEmail(mdeFreigabeKey, _builder.Errors);
            throw new OfficeLineException(_builder.Errors.GetDescriptionSummary());
        }

        #endregion

        #region Methods private

        /// <summary>
        /// A key with its own target keeps it. Otherwise exactly one configured target is required:
        /// ["X"] assigns "X" to the key, while none or two throw and Process skips that key.
        /// </summary>
        private static void Validate(MdeFreigabeKey mdeFreigabeKey, [NotNull] string[] mdeBelegkennzeichenDestination)
        {
            if (!string.IsNullOrWhiteSpace(mdeFreigabeKey.MdeBelegkennzeichenDestination))
                return; 
            
            if (mdeBelegkennzeichenDestination.Length == 0 || mdeBelegkennzeichenDestination.Length > 1)
                throw new OfficeLineException(
                    $"Belegart {mdeFreigabeKey.Belegkennzeichen}: Kein oder mehr als eine Ziel-Mdebelegart" +
                    $" in den Grundlagen hinterlegt.");

            mdeFreigabeKey.MdeBelegkennzeichenDestination = mdeBelegkennzeichenDestination[0];
        }

        /// <summary>
        /// Loads the production document by converting the whole BelIdList to an integer. If
        /// loading fails, the load errors are thrown instead of the builder's summary.
        /// </summary>
        private void CreateEmail(MdeFreigabeKey belegKey, ApplicationStateInfo errors)
        {
            //Beleg laden, da ggf. Errors noch vom zuvor bear. Beleg sind
            var beleg = new Beleg(Mandant);
            if (!beleg.Load(ConversionHelper.ToInt32(belegKey.BelIdList)))
                throw new OfficeLineException(25020,
                    beleg.Errors.GetDescriptionSummary());

            //Angelegt-Mail Adresse 
            string toAddress = Mandant.MainDevice.Entities.USysSecurityUser.GetItem(beleg.AngelegtVon)?.EMailValue;

            // The recipient is the user who created the document. With no address no mail is
            // queued, but ProcessMdeKey still throws.
            if (string.IsNullOrWhiteSpace(toAddress))
                return;

            //Absender
            string fromAdressMailSettings = Mandant.MainDevice.Entities.USysSecurityUser.GetItem(Mandant.Benutzer.Name)?.EMailValue;

            string subject = $"Fehler bei MDE-Belegfreigabe PPS-Beleg: {beleg.Belegnummer})";
            string text = errors.GetDescriptionSummary();
            var mailVersand = new MailVersandItem(Mandant, toAddress, fromAdressMailSettings, subject, text, 58,
                (short) 58, "mobile Datenerfassung Produktion");

            var mailCol = MailVersandData.GetListUnversendet(Mandant, false);
            // A mail is queued only when no unsent mail has the same subject. The subject contains
            // the document number, so repeated failures of one document leave a single pending
            // mail.
            if (mailCol.All(m => m.MailSubject != mailVersand.MailSubject))
                MailVersandData.Upsert(Mandant, mailVersand); 
        }

        #endregion

        #region Methods public overrides

        /// <summary>
        /// Empty; all work runs in Execute.
        /// </summary>
        public override void Prepare(){}

        #endregion
    }
}
