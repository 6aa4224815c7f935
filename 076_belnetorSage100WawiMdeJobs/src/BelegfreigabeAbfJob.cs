/*
 * Releases MDE-captured purchase or sales documents into the merchandise system and prints them.
 * Execute takes a waiting semaphore named after the reference type and loads the keys due for
 * release, using the manual-quantity setting and the view. It then runs Process under the lock.
 * For each key, Process sets per-key flags on the shared config, builds a fresh builder from it,
 * fills in a default target MDE document type, releases and prints. Builder errors queue a
 * notification mail to the document's editor and raise an exception, which Process logs and
 * collects so the next key still runs.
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
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Mde.Jobs
{
    /// <summary>
    /// Freigabe der ABF-Belege im Warenwirtschaft
    /// </summary>
    public class BelegfreigabeAbfJob : PrepareExecuteProcessBase
    {
        #region Constants

        public const string SemphoreAutoverarbeiten = "MDE-Belegfreigabe {0}";
        public const string SemaphoreAbfbeleg = "{0}-Beleg: {1}";

        #endregion
        
        #region Fields

        /// <summary>
        /// Replaced for each key in Process after PrepareIntern, so each key is handled by a
        /// builder made from the config carrying that key's flags.
        /// </summary>
        private IMdeBuildFreigabe _builder;

        private readonly MdeBuildFreigabeConfig _mdeBuildFreigabeConfig;

        #endregion

        #region Properties

        public List<MdeFreigabeKey> MdeFreigabeKeys { get; } = new List<MdeFreigabeKey>();
        
        #endregion
        
        #region Constructors

        /// <summary>
        /// Only the reference type is checked; FreigabeSicht may be blank and is passed on to the
        /// data query as given.
        /// </summary>
        public BelegfreigabeAbfJob(Mandant man, MdeBuildFreigabeConfig mdeBuildFreigabeConfig) : base(man)
        {
            _mdeBuildFreigabeConfig = mdeBuildFreigabeConfig;
            if (string.IsNullOrWhiteSpace(mdeBuildFreigabeConfig.ReferenzTypShortValue))
                throw new ArgumentNullException("Referenztyp (EK/VK) nicht angegeben.");
        }

        #endregion

        #region Methods public overrides

        public override void Execute()
        {
            using (Mandant.MultiUserServiceMain.AquireSemaphore(string.Format(SemphoreAutoverarbeiten, _mdeBuildFreigabeConfig.ReferenzTypShortValue), SemaphoreLockMode.Wait))
            {

                switch (_mdeBuildFreigabeConfig.ReferenzTypShortValue)
                {
                    case "VK":
                        MdeFreigabeKeys.AddRange(BelegfreigabeSage100Data.GetBelegeVerkauf2Freigeben(Mandant, 
                            _mdeBuildFreigabeConfig.ManuelleMenge, _mdeBuildFreigabeConfig.FreigabeSicht).ToList());
                        break;
                    default:
                        // Any value other than "VK" is treated as purchase.
                        MdeFreigabeKeys.AddRange(BelegfreigabeSage100Data.GetBelegeEinkauf2Freigeben(Mandant, 
                            _mdeBuildFreigabeConfig.ManuelleMenge, _mdeBuildFreigabeConfig.FreigabeSicht).ToList());
                        break;
                }

                if (!MdeFreigabeKeys.Any()) return;
                Process();
            }
        }

        #endregion
        
        #region Methods public

        public void Process()
        {
            Message.DoMeterInit(string.Format(Properties.Resources.InfoProcessingMdeFreigabe, _mdeBuildFreigabeConfig.ReferenzTypShortValue), MdeFreigabeKeys.Count);

            //Zielmdebelegart
            string[] mdeBelegkennzeichenDestination = FreigabeHelper.GetFreigabeMdeBelegartenDestination(Mandant, _mdeBuildFreigabeConfig.ReferenzTypShortValue);

            foreach (MdeFreigabeKey mdeFreigabeKey in MdeFreigabeKeys)
            {
                try
                {
                    // PrepareIntern sets this key's flags on the config before the builder reads it.
                    PrepareIntern(mdeFreigabeKey);
                    // Built per key and after PrepareIntern, so the factory receives the config
                    // with this key's Sammelfreigabe and MdeBelegkennzeichenChangeAllowed values.
                    _builder = MdeBuildFreigabeFactory.CreateMdeBuildFreigabe(Mandant, _mdeBuildFreigabeConfig);
                    ValidateIntern(mdeFreigabeKey, mdeBelegkennzeichenDestination);
                    // If ExecuteIntern throws, PrintIntern is skipped, so only documents that were
                    // released get printed.
                    ExecuteIntern(mdeFreigabeKey);
                    PrintIntern();
                }catch(Exception ex)
                {
                    Errors.AppendException(ex);
                    // The label is "Einkauf" only for Erfassungsart 4100; every other value is
                    // logged as "Verkauf".
                    TraceLog.LogError($"autom. Freigabe {(mdeFreigabeKey.Erfassungsart == 4100 ? "Einkauf" : "Verkauf")}" +
                                $" (BelID: {mdeFreigabeKey.BelIdList})");
                }
                Message.DoMeterUpdate();
            }

            Message.DoMeterRemove();
        }

        /// <summary>
        /// A key that already names a target keeps it. Otherwise the configured list must hold
        /// exactly one entry: ["X"] sets the key's target to "X", while an empty list or ["A","B"]
        /// throws and Process's catch skips the key. The key object itself is modified.
        /// </summary>
        private static void ValidateIntern(MdeFreigabeKey mdeFreigabeKey, [NotNull] string[] mdeBelegkennzeichenDestination)
        {
            if (!string.IsNullOrWhiteSpace(mdeFreigabeKey.MdeBelegkennzeichenDestination))
                return;

            if (mdeBelegkennzeichenDestination.Length == 0 || mdeBelegkennzeichenDestination.Length > 1)
                throw new OfficeLineException(
                    $"Belegart {mdeFreigabeKey.Belegkennzeichen}: Kein oder mehr als ein Ziel-Mdebelegart" +
                    $" in den Grundlagen hinterlegt.");

            mdeFreigabeKey.MdeBelegkennzeichenDestination = mdeBelegkennzeichenDestination[0];
        }

        private void PrepareIntern(MdeFreigabeKey mdeFreigabeKey)
        {
            // A combined release is detected by a comma in the id list: "12,15" sets
            // Sammelfreigabe true, "12" sets it false. This changes the caller's config object, so
            // after Process it holds the last key's values.
            _mdeBuildFreigabeConfig.Sammelfreigabe = mdeFreigabeKey.BelIdList.Contains(',');
            // This runs before ValidateIntern fills in a default destination, so the flag is set
            // for keys that arrive without one.
            _mdeBuildFreigabeConfig.MdeBelegkennzeichenChangeAllowed =
                string.IsNullOrWhiteSpace(mdeFreigabeKey.MdeBelegkennzeichenDestination);
        }

        /// <summary>
        /// The exception thrown here carries the builder's error summary and is what Process
        /// records for the key.
        /// </summary>
        private void ExecuteIntern(MdeFreigabeKey mdeFreigabeKey)
        {
            _builder.BelegFreigabe(mdeFreigabeKey);

            //Wenn Nachrichten vom Freigabe-Builder vorhanden sind, dann Versand der EMail und Exception
            if (!_builder.Errors.Any())
                return;
            
            // CreateEmail throws when the document cannot be loaded. That exception then
            // propagates instead of the summary exception below.
            CreateEmail(mdeFreigabeKey, _builder.Errors);
            throw new OfficeLineException(_builder.Errors.GetDescriptionSummary());
        }

        private void PrintIntern()
        {
            _builder.Print();
        }
        
        /// <summary>
        /// The mail goes to the user stored as Bearbeiter on the loaded document. It is sent from
        /// the current user's address, which is null when that user has none.
        /// </summary>
        private void CreateEmail(MdeFreigabeKey belegKey, ApplicationStateInfo errors)
        {
            //Beleg laden, da ggf. Errors noch vom zuvor bear. Beleg sind
            var beleg = new Beleg(Mandant, (Erfassungsart)belegKey.Erfassungsart);
            // For a combined release, BelIdList contains commas, so the first id is used to load
            // the document.
            if (!beleg.Load(ConversionHelper.ToInt32(belegKey.BelIdList.Split(',')[0].Trim())))
                throw new OfficeLineException(25020,
                    beleg.Errors.GetDescriptionSummary());
            
            //Angelegt-Mail Adresse Abf/Sc-Beleg
            string toAddress = Mandant.MainDevice.Entities.USysSecurityUser.GetItem(beleg.Bearbeiter)?.EMailValue;
            
            // Without a recipient address no mail is queued, but ExecuteIntern still throws
            // afterwards.
            if (string.IsNullOrWhiteSpace(toAddress))
                return;

            //Absender
            string fromAdressMailSettings = Mandant.MainDevice.Entities.USysSecurityUser.GetItem(Mandant.Benutzer.Name)?.EMailValue;

            string subject = $"Fehler bei MDE-Belegfreigabe {(belegKey.Erfassungsart == 4100 ? "Einkauf" : "Verkauf")} (Abf-Beleg: {beleg.BelegnummerFormatiert})";
            subject = subject.Replace("$Erfassungsart$", belegKey.Erfassungsart == 4100 ? "Einkauf" : "Verkauf");
            string text = errors.GetDescriptionSummary();
            var mailVersand = new MailVersandItem(Mandant, toAddress, fromAdressMailSettings, subject, text, 30,
                (short) 30, "mobile Datenerfassung Handel");

            var mailCol = MailVersandData.GetListUnversendet(Mandant, false);
            // A mail is queued only if no unsent mail has the same subject. Repeated failures of
            // the same document number therefore leave one pending mail until it is sent.
            if (mailCol.All(m => m.MailSubject != mailVersand.MailSubject))
                MailVersandData.Upsert(Mandant, mailVersand); 
        }

        #endregion

        #region Methods public overrides

        /// <summary>
        /// Prepare is empty; all work runs in Execute.
        /// </summary>
        public override void Prepare(){}
        
        #endregion
    }
}
