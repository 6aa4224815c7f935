/*
 * Deletes MDE release entries for purchase or sales documents in the merchandise system, one key
 * at a time. Execute takes a waiting multi-user semaphore named after the reference type. It
 * fetches the keys to delete for the configured view into MdeFreigabeKeys and, if any came back,
 * calls Process while still holding the lock. Process builds one release builder from the config
 * and runs its delete for each key. Builder errors become exceptions that are logged and collected
 * in the job's Errors, so the remaining keys still run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Mde.Freigabe;
using belnetor.Sage100.Wawi.Mde.Freigabe.Builders;
using belnetor.Sage100.Wawi.Mde.Freigabe.Helpers;
using Renlarex.Core.MultiUser;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Mde.Jobs
{
    /// <summary>
    /// Löschen der ABF-Belege im Wawi 
    /// </summary>
    public class BelegfreigabeAbfDeleteJob : PrepareExecuteProcessBase
    {
        #region Constants

        public const string SemphoreAutoverarbeiten = "MDE-Belegfreigabe löschen {0}";
        public const string SemaphoreAbfbeleg = "{0}-Beleg: {1}";

        #endregion

        #region Fields

        private readonly MdeBuildFreigabeConfig _mdeBuildFreigabeConfig;

        #endregion

        #region Properties

        public List<MdeFreigabeKey> MdeFreigabeKeys { get; } = new List<MdeFreigabeKey>();

        #endregion

        #region Constructors

        /// <summary>
        /// Both the view and the reference type must be non-blank, so a bad config fails here
        /// rather than in Execute. A null config throws NullReferenceException at the first check.
        /// </summary>
        public BelegfreigabeAbfDeleteJob(Mandant man, MdeBuildFreigabeConfig mdeBuildFreigabeConfig) : base(man)
        {
            _mdeBuildFreigabeConfig = mdeBuildFreigabeConfig;
            if (string.IsNullOrWhiteSpace(mdeBuildFreigabeConfig.FreigabeSicht))
                throw new ArgumentNullException("Sicht für Datenherkunft nicht angegeben.");
            if (string.IsNullOrWhiteSpace(mdeBuildFreigabeConfig.ReferenzTypShortValue))
                throw new ArgumentNullException("Referenztyp (EK/VK) nicht angegeben.");
        }

        #endregion

        #region Methods public overrides

        public override void Execute()
        {            
            // For ReferenzTypShortValue "VK" the lock name becomes "MDE-Belegfreigabe löschen VK".
            // The PPS delete job uses the same format, so jobs with equal reference type values
            // wait for each other.
            using (Mandant.MultiUserServiceMain.AquireSemaphore(string.Format(SemphoreAutoverarbeiten, _mdeBuildFreigabeConfig.ReferenzTypShortValue), SemaphoreLockMode.Wait))
            {

                switch (_mdeBuildFreigabeConfig.ReferenzTypShortValue)
                {
                    case "VK":

                        MdeFreigabeKeys.AddRange(Freigabe.BelegfreigabeSage100Data.GetBelegeVerkauf2Delete(Mandant, _mdeBuildFreigabeConfig.FreigabeSicht).ToList());
                        break;
                    // Every value other than "VK", not only "EK", takes the purchase path.
                    default:
                        MdeFreigabeKeys.AddRange(Freigabe.BelegfreigabeSage100Data.GetBelegeEinkauf2Delete(Mandant, _mdeBuildFreigabeConfig.FreigabeSicht).ToList());
                        break;
                }

                if (!MdeFreigabeKeys.Any()) return;
                Process();

            }
        }

        #endregion

        #region Methods public

        /// <summary>
        /// Process is public and reads only MdeFreigabeKeys, so the semaphore is held only when
        /// Process is reached through Execute.
        /// </summary>
        public void Process()
        {
            Message.DoMeterInit(string.Format(Properties.Resources.InfoProcessingMdeFreigabeLoeschen, _mdeBuildFreigabeConfig.ReferenzTypShortValue), MdeFreigabeKeys.Count);
            var mdeBuild = MdeBuildFreigabeFactory.CreateMdeBuildFreigabe(Mandant, _mdeBuildFreigabeConfig);
            foreach (MdeFreigabeKey mdeFreigabeKey in MdeFreigabeKeys)
            {
                try
                {
                    mdeBuild.BelegFreigabeDelete(mdeFreigabeKey);
                    // A delete that returns normally but leaves entries in the builder's Errors
                    // still counts as failed and goes to the catch below.
                    if (mdeBuild.Errors.Any())
                        throw new OfficeLineException(25020,
                            mdeBuild.Errors.GetDescriptionSummary());
                }
                catch(Exception ex)
                {
                    Errors.AppendException(ex);
                    TraceLog.LogError( $"autom. Löschen der Freigabe {(mdeFreigabeKey.Erfassungsart == 4100 ? "Einkauf" : "Verkauf")}" +
                                      $" (BelID: {mdeFreigabeKey.BelIdList}): {ex.Message}");
                }
                // The meter advances for failed keys too, keeping it in step with the count given
                // to DoMeterInit.
                Message.DoMeterUpdate();
            }
            Message.DoMeterRemove();
        }

        #endregion

        #region Methods public overrides

        /// <summary>
        /// Prepare does nothing; the key lookup happens in Execute.
        /// </summary>
        public override void Prepare(){}

        #endregion
    }
}
