/*
 * Runs the automatic fill of picking warehouses for a list of stored configurations. The
 * constructor loads the configurations. Execute takes a global waiting semaphore and calls Process
 * when any were loaded. Process hands each configuration to one shared builder under an additional
 * per-configuration semaphore. Builder errors trigger a notification mail to the address stored on
 * the configuration and an exception that Process logs and collects before moving on.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Entities;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Mde.Freigabe.Builders;
using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Mde.Jobs
{
    /// <summary>
    /// autom. Freigabe
    /// </summary>
    public class BelegfreigabeKommLagerJob : PrepareExecuteProcessBase
    {
        #region Constants

        public const string SemphoreAutoverarbeiten = "Kommissionierlager füllen";
        public const string SemaphoreKommLagerId = "Komm.-Lager füllen ID: {0}";

        #endregion

        #region Fields

        /// <summary>
        /// Created once per Process call and reused for every configuration, with both PrepareData
        /// and ExecuteData switched on.
        /// </summary>
        private MdeBuildFreigabeKommLager _builder;

        /// <summary>
        /// Filled only in the constructor, so the set of configurations is fixed when the job is
        /// built.
        /// </summary>
        private readonly List<MdeKommLagerProperty> KommLagerCol = new List<MdeKommLagerProperty>();
        #endregion

        #region Constructors

        public BelegfreigabeKommLagerJob(Mandant man, List<int> kommLagerIds) : base(man)
        {
            // A null list, or one with no id above zero, loads through the overload taking true
            // instead of ids. For example, [0, -1] takes that path, while [0, 7] passes both
            // values through as the id array. Loading uses the main device's current connection
            // and transaction at construction time.
            if (kommLagerIds == null || !kommLagerIds.Exists(id => id > 0))
                KommLagerCol.AddRange(MdeKommLagerPropertyData.Get(man.MainDevice.RealConnection(), 
                    man.MainDevice.RealTransaction(), man.Id, true));
            else
                KommLagerCol.AddRange(MdeKommLagerPropertyData.Get(man.MainDevice.RealConnection(),
                    man.MainDevice.RealTransaction(), man.Id, kommLagerIds.ToArray()));
        }

        #endregion

        #region Methods public overrides

        public override void Execute()
        {
            // The lock name has no placeholder, so every run of this job waits on the same
            // semaphore whatever configurations it holds.
            using (Mandant.MultiUserServiceMain.AquireSemaphore(SemphoreAutoverarbeiten, SemaphoreLockMode.Wait))
            {
                if (!KommLagerCol.Any()) return;
                Process();
            }
        }
        
        #endregion

        #region Methods public

        public void Process()
        {
            Message.DoMeterInit(Properties.Resources.InfoProcessingMdeFreigabeKommLagerFuellen, KommLagerCol.Count);
            _builder = new MdeBuildFreigabeKommLager(Mandant, Mandant.MultiUserServiceMain.ConnectionId)
                {PrepareData = true, ExecuteData = true};

            foreach (MdeKommLagerProperty kommLagerItem in KommLagerCol)
            {
                try
                {
                    ProcessMdeKey(kommLagerItem);
                }
                catch (Exception ex)
                {
                    Errors.AppendException(ex);
                    TraceLog.LogError($"autom. Freigabe Komm.-Lager füllen (Konfigurtions-ID {kommLagerItem.Id}): {ex.Message}");
                }

                Message.DoMeterUpdate();
            }

            Message.DoMeterRemove();
        }

        private void ProcessMdeKey(MdeKommLagerProperty item)
        {
            // For configuration 7 the lock name is "Komm.-Lager füllen ID: 7".
            using (Semaphore sema = Mandant.MultiUserServiceMain.AquireSemaphore(
                string.Format(SemaphoreKommLagerId, item.Id), SemaphoreLockMode.Wait))
            {
                // When the lock reports Failed, the item is skipped without an error entry, and
                // Process still advances the meter for it.
                if (sema.Failed)
                    return;

                _builder.BelegFreigabe(item);

                //Wenn Nachrichten vom Freigabe-Builder vorhanden sind, dann Versand der EMail und Exception
                if (!_builder.Errors.Any()) return;

                // The mail is queued before the throw, since nothing after the throw runs.
                CreateEmail(item, _builder.Errors);
                throw new OfficeLineException(_builder.Errors.GetDescriptionSummary());
            }
        }

        private void CreateEmail(MdeKommLagerProperty item, ApplicationStateInfo errors)
        {        
            // The recipient comes from the configuration itself. A blank address means no mail,
            // but ProcessMdeKey still throws.
            if (string.IsNullOrWhiteSpace(item.EMail))
                return;

            //Absender
            string fromAdressMailSettings = Mandant.MainDevice.Entities.USysSecurityUser
                .GetItem(Mandant.Benutzer.Name)?.EMailValue;

            string subject = $"Fehler bei Kommissionierlager füllen Datensatz: {item.Matchcode} (ID: {item.Id})";
            string text = errors.GetDescriptionSummary();
            var mailVersand = new MailVersandItem(Mandant, item.EMail, fromAdressMailSettings, subject, text, 30,
                (short) 30, "mobile Datenerfassung Handel");

            var mailCol = MailVersandData.GetListUnversendet(Mandant, false);
            // Mails are deduplicated by subject against unsent mails. The subject includes the
            // configuration id, so failures of different configurations each get their own mail.
            if (mailCol.All(m => m.MailSubject != mailVersand.MailSubject))
                MailVersandData.Upsert(Mandant, mailVersand); 
        }

        #endregion

        #region Methods public overrides

        public override void Prepare(){}
        
        #endregion
    }
}
