/*
 * Releases MDE documents into Abf documents through MdeBelegConverterAbfBelege, and undoes such
 * releases. Initialize must run first: it sets up the base state and builds the converter.
 * BelegFreigabe clears the previous run's print lists and locks the documents. It then copies the
 * check settings from the config into the converter and, for each document group, updates
 * commissioning data before handing the IDs to the converter. After the locks are released, the
 * converter's printed documents and errors are collected into AbfBelege, FreigabeBelege and
 * Errors, which Print and GetPrintKeys then read. BelegFreigabeDelete resets the commissioning
 * status to Predefined and deletes each document through the converter, stopping at the first
 * error.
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
    public class MdeBuildFreigabeAbf : MdeBuildFreigabeBase
    {
        /// <summary>
        /// Created in Initialize and reused by every later call; its print lists and error list
        /// carry the results of one BelegFreigabe run back to this builder.
        /// </summary>
        private MdeBelegConverterAbfBelege _converter;

        public override void Initialize(Mandant man, MdeBuildFreigabeConfig mdeBuildFreigabeConfig)
        {
            base.Initialize(man, mdeBuildFreigabeConfig);

            _converter = new MdeBelegConverterAbfBelege() { MdeBelegkennzeichenChangeAllowed = mdeBuildFreigabeConfig.MdeBelegkennzeichenChangeAllowed };
            // Reference type "VK" selects Erfassungsart.Lieferung; any other value, null included,
            // selects Wareneingang. The auto-import mode is cast from the config's numeric value.
            _converter.Initialize(Mandant, DateFunctions.ManJahr, "", mdeBuildFreigabeConfig.ReferenzTypShortValue == "VK" ? Erfassungsart.Lieferung : Erfassungsart.Wareneingang, (MdeEnum.MDE_BELEGFREIGABE_AUTO_IMPORT_MODES)mdeBuildFreigabeConfig.AutoFreigabeMode, true, new Message(), Errors);
        }

        public override void BelegFreigabe(MdeFreigabeKey mdeFreigabeKey)
        {
            // These lists are cleared before the new run so that documents from an earlier call
            // are not printed again; the null-conditionals let this run even if the converter or
            // its lists are not set.
            AbfBelege.Clear();
            _converter?.PrintAbfBelege?.Clear();
            _converter?.PrintMdeBelege?.Clear();

            // The base call replaces Errors and FreigabeBelege with fresh instances, so results
            // are gathered into new collections from this point.
            base.BelegFreigabe(mdeFreigabeKey);

            try
            {
                // If locking fails, CreateSemaphore has already added error 25020 to Errors and
                // the method returns. The finally block still releases any locks taken, but the
                // collection steps after it are skipped, so AbfBelege stays empty.
                if (!CreateSemaphore(mdeFreigabeKey, $"Beleg ({MdeBuildFreigabeConfig.ReferenzTypShortValue})"))
                    return;

                _converter.SetMdeBelegart(mdeFreigabeKey.MdeBelegkennzeichenDestination, true); // Zuerst Belegart setzen, da Konfig nun von Belegart abhängig ist

                if (_converter.BehaviourConfiguration == null) // Wenn noch nicht gesetzt (in MDE schon gesetzt für Anzeigen in der GUI)
                    _converter.BehaviourConfiguration = new BelegfreigabeBehaviourConfiguration(Mandant, mdeFreigabeKey.MdeBelegkennzeichenDestination);
                // These config values overwrite the behaviour configuration on every run,
                // including one the GUI set up earlier.
                _converter.BehaviourConfiguration.KeinePruefungKreditlimit = MdeBuildFreigabeConfig.NoCheckKreditlimit;
                _converter.BehaviourConfiguration.KeinePruefungLiefersperre = MdeBuildFreigabeConfig.NoCheckLiefersperre;
                _converter.BehaviourConfiguration.CheckLieferterminMode = (short)MdeBuildFreigabeConfig.CheckLieferterminMode;
                // LieferterminMax is copied only when it is a valid date; otherwise the behaviour
                // configuration keeps its current value.
                if (DateTimeHelper.IsValidDate(MdeBuildFreigabeConfig.LieferterminMax))
                    _converter.BehaviourConfiguration.LieferterminMax = MdeBuildFreigabeConfig.LieferterminMax;

                // With Sammelfreigabe, "12,15" stays one group; without it, the list yields "12"
                // and "15", and each is released separately.
                var belIds = SplitFreigabeBelIds(mdeFreigabeKey.BelIdList);
                foreach (var belId in belIds)
                {
                    // Wenn Fortsetzung auf Abf-Beleg, zuerst Kommi-Status setzen
                    foreach (var refId in belId.Split(','))
                    {
                        // This applies only when the destination Belegart continues on the Abf
                        // document. The target Vorgang is looked up from the reference BelID, and
                        // a result of 0 or less means none was found, so no status is set.
                        if (_converter.MdeBelegart.ZielbelegFortsetzenModus == MdeEnum.MdeZielbelegFortsetzenModus.Abf)
                        {
                            int vorgangId = BuildAbfData.GetZielbelegIdVorgang(Mandant, new belnetor.Mde.MdeBeleg() { ReferenzBelID = refId.ToInt32(), Belegkennzeichen = mdeFreigabeKey.MdeBelegkennzeichenDestination }, (Erfassungsart)mdeFreigabeKey.Erfassungsart);
                            if (vorgangId > 0)
                                BuildAbfData.SetKommissionierStatus(Mandant, (Erfassungsart)mdeFreigabeKey.Erfassungsart, vorgangId, MdeKommissionierstatus.Freigegeben);
                        }

                        if (mdeFreigabeKey.Erfassungsart == 4000) ///VK
                            AbfBelegDataProvider.ResetKommissionierungKennzeichen(Mandant, refId.ToInt32());
                    }

                    // This reduces the position list to the current group: for group "12",
                    // "12::1,15::3" becomes "12::1".
                    var belPosIds = GetFreigabeBelPosIds(belId, mdeFreigabeKey.BelPosIdList);

                    // The flag is true only when the group holds several IDs, which happens only
                    // in Sammelfreigabe.
                    _converter.BelegFreigabeAbf(belId,
                    (MdeEnum.MDE_BELEGFREIGABE_POS_MODES)MdeBuildFreigabeConfig.PositionFreigabeMode,
                    belPosIds,
                    belId.Split(',').Length > 1,
                    mdeFreigabeKey.MdeUserDestination);
                }
            }
            catch (Exception ex)
            {
                // The exception is logged and rethrown after the finally block releases the locks.
                // Converter results and errors are then not copied.
                TraceLog.LogException(ex);
                throw;
            }
            finally
            {
                DisposeSemaphore();
            }

            // Collected after the locks are released; Print and GetPrintKeys read AbfBelege.
            AbfBelege.AddRange(_converter.PrintAbfBelege.ToList());
            FreigabeBelege.AddRange(_converter.PrintMdeBelege.ToArray());
            
            // The converter's errors are copied into the fresh Errors that base.BelegFreigabe
            // created, so callers see them there.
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
                // The separator is ';' if the list contains one, otherwise ','. Duplicates are
                // removed, so "5;5;7" is processed as 5 and then 7.
                char separator = (mdeFreigabeKey.BelIdList.Contains(";") ? ';' : ',');

                var belIds = mdeFreigabeKey.BelIdList.Split(separator).Distinct().ToList();
                foreach (var belId in belIds)
                {
                    // Each Abf ID linked to MDE target documents for this ID and reference type is
                    // reset to Predefined before the converter deletes the document.
                    var docNo = BelegFreigabeData.GetAbfBelIdsWithMdeSollbelege(Mandant, new Int32[] { belId.ToInt32() }, MdeBuildFreigabeConfig.ReferenzTypShortValue);
                    foreach (var r in docNo)
                    {
                        BuildAbfData.SetKommissionierStatus(Mandant, r, MdeKommissionierstatus.Predefined);
                    }

                    _converter.BelegFreigabeAbfDelete(belId.ToInt32());
                    // The first converter error ends the loop: it is copied into Errors and
                    // thrown. The finally block then clears the converter's errors and releases
                    // the locks, and later IDs in the list are left untouched.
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
                // Cleared on both success and failure, so the next call starts with an empty
                // converter error list.
                _converter.Errors.Clear();
                DisposeSemaphore();
            }
        }

        public override void Print()
        {
            base.Print();

            // The base call has already printed FreigabeBelege if that is configured; Abf
            // documents are printed under the current user's name.
            if (MdeBuildFreigabeConfig.PrintAbfBeleg)
                PrintHelper.PrintAbfBeleg(Mandant, AbfBelege, Mandant.Benutzer.Name);
        }

        public override Dictionary<string, List<string>> GetPrintKeys()
        {
            var printKeys = base.GetPrintKeys();

            var keys = new List<string>();
            AbfBelege.ForEach(b =>
            {
                // For example, Handle 42 with Erfassungsart 4000 gives "BelID:=42;
                // Erfassungsart:=4000". A document that appears twice yields a single key.
                var key = $"BelID:={b.Handle}; Erfassungsart:={(short)b.Erfassungsart}";
                if (!keys.Contains(key))
                    keys.Add(key);
            });
            // The "AbfBelege" entry is added only when there is at least one key, so callers can
            // test for it being present.
            if (keys.Any())
                printKeys.Add("AbfBelege", keys);

            return printKeys;
        }

        //GetterSetter
        public List<Renlarex.OfficeLine.Wawi.BelegEngine.Beleg> AbfBelege { get; } = new List<Renlarex.OfficeLine.Wawi.BelegEngine.Beleg>();
    }
}
