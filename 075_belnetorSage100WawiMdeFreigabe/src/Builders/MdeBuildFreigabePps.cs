/*
 * Releases MDE documents into production documents through MdeBelegConverterPps, always in
 * Gesamtbeleg mode, and undoes such releases. Initialize must run first to build the converter,
 * which gets Erfassungsart.keine instead of a value derived from the reference type. BelegFreigabe
 * sets the destination Belegart, then passes each document group with its filtered positions to
 * BelegFreigabePps2. It then collects the converter's printed MDE documents and errors into
 * FreigabeBelege and Errors. BelegFreigabeDelete locks the documents, deletes each through the
 * converter and throws at the first error. This builder applies no behaviour configuration from
 * the config.
 */
using belnetor.OfficeLine.Wawi.MDE;
using belnetor.OfficeLine.Wawi.MDE.BusinessLogic;
using belnetor.Sage100.Wawi.Mde.Belegfreigabe;
using belnetor.Sage100.Wawi.Mde.Freigabe.Helpers;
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
    public class MdeBuildFreigabePps : MdeBuildFreigabeBase
    {
        private MdeBelegConverterPps _converter;

        public override void Initialize(Mandant man, MdeBuildFreigabeConfig mdeBuildFreigabeConfig)
        {
            base.Initialize(man, mdeBuildFreigabeConfig);

            _converter = new MdeBelegConverterPps();
            // The reference type plays no part here; Erfassungsart.keine is always passed.
            _converter.Initialize(Mandant, DateFunctions.ManJahr, "", Erfassungsart.keine, (MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES)mdeBuildFreigabeConfig.AutoFreigabeMode, true, new Message(), Errors);
        }

        public override void BelegFreigabe(MdeFreigabeKey mdeFreigabeKey)
        {
            // Clearing the print list first stops documents from an earlier run being collected
            // again below.
            _converter?.PrintMdeBelege?.Clear();

            base.BelegFreigabe(mdeFreigabeKey);

            try
            {
                // Only the destination Belegart is passed; no behaviour configuration is built or
                // copied from the config.
                _converter.SetMdeBelegart(mdeFreigabeKey.MdeBelegkennzeichenDestination);

                var belIds = SplitFreigabeBelIds(mdeFreigabeKey.BelIdList);
                foreach (var belId in belIds)
                {
                    var belPosIds = GetFreigabeBelPosIds(belId, mdeFreigabeKey.BelPosIdList);

                    // Every group is released in Gesamtbeleg mode, whatever the config holds. Only
                    // the position mode comes from the config.
                    _converter.BelegFreigabePps2(belId,
                        MdeEnum.MDE_BELEGFREIGABE_PPS_MODES.Gesamtbeleg,
                        (MdeEnum.MDE_BELEGFREIGABE_POS_MODES)MdeBuildFreigabeConfig.PositionFreigabeMode,
                        belPosIds,
                        belId.Split(',').Length > 1,
                        mdeFreigabeKey.MdeUserDestination);
                }
            }
            catch (Exception ex)
            {
                // The exception is logged and rethrown; the result copy below is skipped.
                TraceLog.LogException(ex);
                throw;
            }
            finally
            {
                DisposeSemaphore();
            }

            // These documents are what the base Print and GetPrintKeys use.
            FreigabeBelege.AddRange(_converter.PrintMdeBelege.ToArray());
            
            // The converter's errors are copied into the Errors that base.BelegFreigabe replaced.
            if (_converter.Errors.Count > 0)
                _converter.Errors.CopyTo(Errors);
        }

        public override void BelegFreigabeDelete(MdeFreigabeKey mdeFreigabeKey)
        {
            base.BelegFreigabeDelete(mdeFreigabeKey);

            try
            {
                // A failed lock leaves error 25020 in Errors and returns without deleting
                // anything; the finally block still runs.
                if (!CreateSemaphore(mdeFreigabeKey, $"Beleg ({MdeBuildFreigabeConfig.ReferenzTypShortValue})"))
                    return;
                char separator = (mdeFreigabeKey.BelIdList.Contains(";") ? ';' : ',');

                // For example, "3;3;5" deletes 3 and then 5.
                var belIds = mdeFreigabeKey.BelIdList.Split(separator).Distinct().ToList();
                foreach (var belId in belIds)
                {
                    // Deletion also runs in Gesamtbeleg mode; the true argument is passed for
                    // every ID.
                    _converter.BelegFreigabePpsDelete(belId.ToInt32(), MdeEnum.MDE_BELEGFREIGABE_PPS_MODES.Gesamtbeleg, true);
                    if (_converter.Errors.Count > 0)
                    {
                        _converter.Errors.CopyTo(Errors);
                        // The first error stops the loop, and the IDs after it stay as they are.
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
                // Converter errors are cleared and locks released on both success and failure.
                _converter.Errors.Clear();
                DisposeSemaphore();
            }
        }
    }
}
