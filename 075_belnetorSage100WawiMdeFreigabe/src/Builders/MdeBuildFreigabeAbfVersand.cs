/*
 * Releases MDE documents through MdeBelegConverterVersandVk and undoes such releases, following
 * the same lock, configure, convert and collect steps as the Abf builder. Initialize must run
 * first, because it builds the converter. BelegFreigabe locks the documents, applies the config's
 * check settings, and passes each document group with its filtered positions to the converter.
 * Once the locks are released, it collects the converter's printed MDE documents and errors into
 * FreigabeBelege and Errors. BelegFreigabeDelete deletes each document through the converter and
 * throws at the first error. No commissioning status is touched, and printing relies entirely on
 * the base class.
 */
using belnetor.OfficeLine.Wawi.MDE;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Wawi.Mde.Belegfreigabe;
using belnetor.Sage100.Wawi.Mde.Freigabe.Helpers;
using Renlarex.Core.Exceptions;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using System;
using System.Collections.Generic;
using System.Linq;

using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using TraceLog = belnetor.Sage100.Integration.Logging.TraceLog;
using belnetor.Mde;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Wawi.Basic;


namespace belnetor.Sage100.Wawi.Mde.Freigabe.Builders
{
    public class MdeBuildFreigabeAbfVersand : MdeBuildFreigabeBase
    {
        /// <summary>
        /// Created in Initialize; its PrintMdeBelege and Errors hold each run's results until
        /// BelegFreigabe copies them.
        /// </summary>
        private MdeBelegConverterVersandVk _converter;

        public override void Initialize(Mandant man, MdeBuildFreigabeConfig mdeBuildFreigabeConfig)
        {
            base.Initialize(man, mdeBuildFreigabeConfig);

            _converter = new MdeBelegConverterVersandVk();
            // Reference type "VK" gives Lieferung; every other value gives Wareneingang.
            _converter.Initialize(Mandant, DateFunctions.ManJahr, "", mdeBuildFreigabeConfig.ReferenzTypShortValue == "VK" ? Erfassungsart.Lieferung : Erfassungsart.Wareneingang, (MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES)mdeBuildFreigabeConfig.AutoFreigabeMode, true, new Message(), Errors);
        }

        public override void BelegFreigabe(MdeFreigabeKey mdeFreigabeKey)
        {
            // Only the MDE print list is cleared here, because this builder keeps no Abf print
            // list.
            _converter?.PrintMdeBelege?.Clear();

            base.BelegFreigabe(mdeFreigabeKey);

            try
            {
                // A failed lock leaves error 25020 in Errors and returns. The finally block
                // releases any locks already taken, and the result copy below is skipped.
                if (!CreateSemaphore(mdeFreigabeKey, $"Beleg ({MdeBuildFreigabeConfig.ReferenzTypShortValue})"))
                    return;

                _converter.SetMdeBelegart(mdeFreigabeKey.MdeBelegkennzeichenDestination, true); // Zuerst Belegart setzen, da Konfig nun von Belegart abhängig ist

                if (_converter.BehaviourConfiguration == null) // Wenn noch nicht gesetzt (in MDE schon gesetzt für Anzeigen in der GUI)
                    _converter.BehaviourConfiguration = new BelegfreigabeBehaviourConfiguration(Mandant, mdeFreigabeKey.MdeBelegkennzeichenDestination);
                // The config flags overwrite the behaviour configuration each run, whether it was
                // just created or set earlier.
                _converter.BehaviourConfiguration.KeinePruefungKreditlimit = MdeBuildFreigabeConfig.NoCheckKreditlimit;
                _converter.BehaviourConfiguration.KeinePruefungLiefersperre = MdeBuildFreigabeConfig.NoCheckLiefersperre;
                _converter.BehaviourConfiguration.CheckLieferterminMode = (short)MdeBuildFreigabeConfig.CheckLieferterminMode;
                // An invalid LieferterminMax leaves the existing value unchanged.
                if (DateTimeHelper.IsValidDate(MdeBuildFreigabeConfig.LieferterminMax))
                    _converter.BehaviourConfiguration.LieferterminMax = MdeBuildFreigabeConfig.LieferterminMax;

                var belIds = SplitFreigabeBelIds(mdeFreigabeKey.BelIdList);
                foreach (var belId in belIds)
                {
                    // For group "8" and positions "8::2,9::1", only "8::2" is passed on; with
                    // Sammelfreigabe, the full position list is passed.
                    var belPosIds = GetFreigabeBelPosIds(belId, mdeFreigabeKey.BelPosIdList);

                    // The fourth argument is true only for a group with more than one ID.
                    _converter.BelegFreigabeAbf(belId,
                    (MdeEnum.MDE_BELEGFREIGABE_POS_MODES)MdeBuildFreigabeConfig.PositionFreigabeMode,
                    belPosIds,
                    belId.Split(',').Length > 1,
                        mdeFreigabeKey.MdeUserDestination);
                }
            }
            catch (Exception ex)
            {
                // The exception is logged and rethrown; FreigabeBelege and Errors then hold no
                // converter results.
                TraceLog.LogException(ex);
                throw;
            }
            finally
            {
                DisposeSemaphore();
            }

            // FreigabeBelege is the list that the base Print and GetPrintKeys read.
            FreigabeBelege.AddRange(_converter.PrintMdeBelege.ToArray());
            
            if (_converter.Errors.Count > 0)
                _converter.Errors.CopyTo(Errors);
        }

        public override void BelegFreigabeDelete(MdeFreigabeKey mdeFreigabeKey)
        {
            base.BelegFreigabeDelete(mdeFreigabeKey);

            try
            {
                if (!CreateSemaphore(mdeFreigabeKey, $"Beleg ({MdeBuildFreigabeConfig.ReferenzTypShortValue})"))
                    return;
                // A ';' anywhere makes ';' the separator, otherwise ',' is used. Distinct keeps
                // each ID once, in first-seen order.
                char separator = (mdeFreigabeKey.BelIdList.Contains(";") ? ';' : ',');

                var belIds = mdeFreigabeKey.BelIdList.Split(separator).Distinct().ToList();
                foreach (var belId in belIds)
                {
                    _converter.BelegFreigabeAbfDelete(belId.ToInt32());
                    // At the first error, it is copied into Errors and thrown, so the remaining
                    // IDs are not deleted.
                    if (_converter.Errors.Count > 0)
                    {
                        _converter.Errors.CopyTo(Errors);
                        throw new OfficeLineException(Errors.GetDescriptionSummary());
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
            finally
            {
                // Clearing the converter's errors here stops a failed call's errors from being
                // reported again in the next one.
                _converter.Errors.Clear();
                DisposeSemaphore();
            }
        }
    }
}
