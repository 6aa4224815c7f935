/*
 * Deletes MDE release entries for production documents. Execute takes a waiting semaphore named
 * after the reference type and collects the production keys to delete for the configured view. If
 * there are any, it runs Process under that lock. Process reuses one builder for all keys. A
 * thrown exception or any builder error counts as a failure that is logged and collected while the
 * loop continues.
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
    /// Löschen der PPS-Belege im Wawi 
    /// </summary>
    public class BelegfreigabePpsDeleteJob : PrepareExecuteProcessBase
    {
        #region Constants

        public const string SemphoreAutoverarbeiten = "MDE-Belegfreigabe löschen {0}";
        public const string SemaphorePpsbeleg = "{0}-Beleg: {1}";

        #endregion

        #region Fields

        private readonly MdeBuildFreigabeConfig _mdeBuildFreigabeConfig;

        #endregion

        #region Properties

        public List<MdeFreigabeKey> MdeFreigabeKeys { get; } = new List<MdeFreigabeKey>();

        #endregion

        #region Constructors

        /// <summary>
        /// Unlike the purchase/sales delete job, FreigabeSicht is not checked here and reaches the
        /// data query as given.
        /// </summary>
        public BelegfreigabePpsDeleteJob(Mandant man, MdeBuildFreigabeConfig mdeBuildFreigabeConfig) : base(man)
        {
            _mdeBuildFreigabeConfig = mdeBuildFreigabeConfig;
            if (string.IsNullOrWhiteSpace(mdeBuildFreigabeConfig.ReferenzTypShortValue))
                throw new ArgumentNullException("Referenztyp (PPS) nicht angegeben.");
        }

        #endregion

        #region Methods public overrides

        public override void Execute()
        {
            // The name format matches the purchase/sales delete job, so the two wait for each
            // other when their reference type values are equal.
            using (Mandant.MultiUserServiceMain.AquireSemaphore(string.Format(SemphoreAutoverarbeiten, _mdeBuildFreigabeConfig.ReferenzTypShortValue), SemaphoreLockMode.Wait))
            {

                MdeFreigabeKeys.AddRange(BelegfreigabeSage100Data.GetBelegeProduktion2Delete(Mandant, _mdeBuildFreigabeConfig.FreigabeSicht).ToList());

                if (!MdeFreigabeKeys.Any()) return;
                Process();

            }
        }

        #endregion

        #region Methods public

        public void Process()
        {
            Message.DoMeterInit(string.Format(Properties.Resources.InfoProcessingMdeFreigabeLoeschen, _mdeBuildFreigabeConfig.ReferenzTypShortValue), MdeFreigabeKeys.Count);
            var mdeBuild = MdeBuildFreigabeFactory.CreateMdeBuildFreigabe(Mandant, _mdeBuildFreigabeConfig);
            foreach (MdeFreigabeKey mdeFreigabeKey in MdeFreigabeKeys)
            {
                try
                {
                    mdeBuild.BelegFreigabeDelete(mdeFreigabeKey);
                    // A delete that returns but leaves builder errors is raised as an exception so
                    // it lands in the catch below.
                    if (mdeBuild.Errors.Any())
                        throw new OfficeLineException(25020,
                            mdeBuild.Errors.GetDescriptionSummary());
                }
                catch(Exception ex)
                {
                    Errors.AppendException(ex);
                    // The log identifies the key by BelPosIdList rather than BelIdList.
                    TraceLog.LogError($"autom. Löschen der Freigabe Produktion (FA {mdeFreigabeKey.BelPosIdList}): {ex.Message}");
                }
                // Runs for failed keys too, keeping the meter in step with the key count.
                Message.DoMeterUpdate();
            }
            Message.DoMeterRemove();
        }

        #endregion

        #region Methods public overrides

        /// <summary>
        /// Empty; key retrieval happens in Execute.
        /// </summary>
        public override void Prepare(){}

        #endregion
    }
}
