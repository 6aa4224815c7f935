/*
 * Hooks into the document (Beleg) lifecycle of before save, save, after save, delete, after delete
 * and after transformation, and keeps additional costs (Zusatzkosten), provisions
 * (Rückstellungen), cost references and document assignments in step with the document. The
 * before-save and save entry points first read the document type's cost and provision modes from
 * BasicFunctions and validate the license, then call the cost manager, the reference helper and
 * the assignment helpers in a fixed order. Public methods log failures and rethrow them, most of
 * them after appending the exception to the document's errors. The two private helpers instead
 * turn exceptions into false, so their callers can throw their own message. The two Refresh
 * methods realign position cost splits with the position's framework contract and recalculate the
 * affected prices.
 */
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Sage100.Wawi.Zusatzkosten.Extensions;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper.BelegZuordnung;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper
{
    /// <summary>
    /// Holds no state of its own; every method works only on the passed Mandant, Beleg and manager,
    /// plus the shared storage-mode setting in ZkConst.
    /// </summary>
    public static class BelegZusatzkostenHelper
    {
        /// <summary>
        /// Funktion für BelegBeforeSave bzw. ZusatzkostenFinanzen-Funktionen.
        /// </summary>
        /// <remarks>
        /// Mandanten
        /// &lt;Fehlerbehandlung&gt;:
        /// Exception throwen.
        /// </remarks>
        public static bool BelegBeforeSave(Mandant man, Beleg beleg, ApplicationStateInfo validationErrors)
        {
            // True means at least one validation below failed; the method returns its negation, so
            // a false result reports validation errors in validationErrors without aborting by
            // exception.
            bool returnValue = false;
            // Records that the license was already validated, so the reference block further down
            // does not validate it a second time.
            bool licenseChecked = false;

            try
            {
                // Cost cleanup and validation run only for document types whose cost mode is not
                // Kein; the reference block below runs for every document type.
                if (BasicFunctions.GetBelegartZusatzkostenModus(man, beleg.Belegart.Kennzeichen, beleg.Erfassungsart) != ZkEnum.ZusatzkostenBelegartModus.Kein)
                {
                    // A failed license check returns false at once, so reference saving is skipped
                    // as well.
                    if (!BasicFunctions.ValidateLicense(man, beleg, true))
                        return false;
                    licenseChecked = true;

                    #region Zusatzkostenzuweisungen bereinigen/alternative Zusatzkosteneinheit

                    ZusatzkostenManager zm = BasicFunctions.GetZusatzkostenManager(man, beleg);
                    // Automatic costs are refreshed first, so the collection fetched next and the
                    // validations below work on the current state.
                    zm.RefreshBelegAutoZusatzkosten(man, beleg);

                    ZusatzkostenCollection zkCollection = BasicFunctions.GetBelegZusatzkosten(man, beleg);
                    // Split assignments for positions no longer in the document are removed before
                    // the validations run on the same manager and document.
                    ZusatzkostenManager.RemoveDeletedPositionen(zkCollection, beleg, true);


                    #endregion Zusatzkostenzuweisungen bereinigen/alternative Zusatzkosteneinheit

                    #region Validate Kontierungsart/Aufteilungsgrund

                    // Both validations always run, even if the first one fails, so
                    // validationErrors collects all messages in one pass.
                    if (!zm.ValidateAufteilungsdifferenzen(man, beleg, validationErrors))
                        returnValue = true;

                    #endregion Validate Kontierungsart/Aufteilungsgrund

                    #region Validate Rückstellungen ohne Auflösungsart (Belegart!)

                    // Only sets the failure flag; the messages themselves are written into
                    // validationErrors by the manager.
                    if(!zm.ValidateRueckstellungenOhneAufloesungen(man, beleg, validationErrors))
                        returnValue = true;


                    #endregion Validate Rückstellungen ohne Auflösungsart (Belegart!)
                }

                #region Zusatzkosten-Referenzen GARRITIX

                // A global storage mode decides the save phase for references;
                // BelegSaveZusatzkosten checks a different value of the same setting, so
                // references are written in at most one of the two phases.
                if (ZkConst.SaveZkReferenzenSpeichermodusBelege == ZkConst.SaveZkReferenzenSpeichermodus.SaveZkReferenzenInGarritixBelegBeforeSave)
                {
                    // Needed when the document type's mode was Kein and the license was not
                    // checked above.
                    if (!licenseChecked)
                        if (!BasicFunctions.ValidateLicense(man, beleg, true))
                            return false;

                    // The private helper reports failure as false instead of throwing; this turns
                    // it into an OfficeLineException that aborts the save.
                    if (!BelegSaveZusatzkostenReferenzen(man, beleg, ZkEnum.SaveMode.Standard))
                        throw new OfficeLineException(string.Format(Properties.Resources.ZusatzkostenSpeichernFehlgeschlagenX0, "Fehler bei Belegzuordnung (Zusatzkosten-Referenzen)."));
                }

                #endregion Zusatzkosten-Referenzen GARRITIX

                // True only when both validations passed, or when the cost block was skipped
                // entirely.
                return !returnValue;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // Only beleg itself is null-guarded here; the mode lookup above already
                // dereferences beleg. The exception is rethrown so the surrounding save fails.
                beleg?.Errors.AppendException(ex);
                throw;
            }
        }

        /// <summary>
        /// Funktion für BelegSave bzw. ZusatzkostenFinanzen-Funktionen.
        /// </summary>
        /// <remarks>
        /// Mandanten
        /// &lt;Fehlerbehandlung&gt;:
        /// Exception throwen.
        /// </remarks>
        public static bool BelegSaveZusatzkosten(Mandant man, Beleg beleg, ZkEnum.SaveMode saveMode)
        {
            try
            {
                // True only when the document type has no cost mode and is also configured without
                // provisions; such documents need only references and assignments saved.
                bool isRestAmount = (BasicFunctions.GetBelegartZusatzkostenModus(man, beleg.Belegart.Kennzeichen, beleg.Erfassungsart) == ZkEnum.ZusatzkostenBelegartModus.Kein &&
                 BasicFunctions.GetBelegartZusatzkostenRueckstellungenModus(man, beleg.Belegart.Kennzeichen, beleg.Erfassungsart) == ZkEnum.ZusatzkostenBelegartRueckstellungenModus.BelegartOhneRueckstellungen);

                if (isRestAmount)
                {
                    // The short path is taken only in the BelegSave storage mode; in any other
                    // mode such documents fall through to the full path, including provision
                    // handling and saving the cost collection.
                    if (ZkConst.SaveZkReferenzenSpeichermodusBelege == ZkConst.SaveZkReferenzenSpeichermodus.SaveZkReferenzenInGarritixBelegSave)
                    {
                        if (!BasicFunctions.ValidateLicense(man, beleg, true))
                            return false;

                        if (!BelegSaveZusatzkostenReferenzen(man, beleg, saveMode))
                            throw new OfficeLineException(string.Format(Properties.Resources.ZusatzkostenSpeichernFehlgeschlagenX0, "Fehler bei Belegzuordnung (Zusatzkosten-Referenzen)."));

                        if (!BelegSaveZusatzkostenBelegZuordnung(man, beleg, saveMode))
                            throw new OfficeLineException(string.Format(Properties.Resources.ZusatzkostenSpeichernFehlgeschlagenX0, "Fehler bei Belegzuordnung speichern."));

                        // Returns before the provision steps and before saving the cost
                        // collection, which these document types do not use.
                        return true;
                    }
                }

                if (!BasicFunctions.ValidateLicense(man, beleg, true))
                    return false;

                #region Rückstellungen löschen

                // In Standard mode, provisions are deleted here and recreated at the end, so they
                // match the saved costs; passing true bases the deletion on the collection from
                // GetBelegZusatzkostenLoad. Other save modes leave provisions untouched.
                if (saveMode == ZkEnum.SaveMode.Standard)
                    DeleteRueckstellungen(man, beleg, true);

                #endregion Rückstellungen löschen

                #region Zusatzkosten-Referenzen GARRITIX

                if (ZkConst.SaveZkReferenzenSpeichermodusBelege == ZkConst.SaveZkReferenzenSpeichermodus.SaveZkReferenzenInGarritixBelegSave)
                {
                    if (!BelegSaveZusatzkostenReferenzen(man, beleg, saveMode))
                        throw new OfficeLineException(string.Format(Properties.Resources.ZusatzkostenSpeichernFehlgeschlagenX0, "Fehler bei Belegzuordnung (Zusatzkosten-Referenzen)."));
                }

                #endregion Zusatzkosten-Referenzen GARRITIX

                #region Belegzuordnung speichern

                // Batch and PPS assignments are saved in every storage mode, not only in the one
                // that writes references here.
                if (!BelegSaveZusatzkostenBelegZuordnung(man, beleg, saveMode))
                    throw new OfficeLineException(string.Format(Properties.Resources.ZusatzkostenSpeichernFehlgeschlagenX0, "Fehler bei Belegzuordnung speichern."));

                #endregion Belegzuordnung speichern

                ZusatzkostenCollection zkCollection = BasicFunctions.GetBelegZusatzkosten(man, beleg);

                // Persists the document's current cost collection using the same save mode.
                Zusatzkosten.DataAccess.ZusatzkostenData.SaveZusatzkosten(man, zkCollection, beleg, saveMode);

                #region Rückstellungen erzeugen

                // CreateRueckstellungen itself returns early for document types configured without
                // provisions.
                if (saveMode == ZkEnum.SaveMode.Standard)
                    CreateRueckstellungen(man, beleg);

                #endregion Rückstellungen erzeugen

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                beleg?.Errors.AppendException(ex);
                throw;
            }
        }

        /// <summary>
        /// Funktion für BelegAfterSave bzw. ZusatzkostenFinanzen-Funktionen.
        /// </summary>
        /// <remarks>
        /// Mandanten
        /// &lt;Fehlerbehandlung&gt;:
        /// Exception throwen.
        /// </remarks>
        public static bool BelegAfterSave(Mandant man, Beleg beleg, ZkEnum.SaveMode saveMode, bool lockBeleg, bool useOwnTransaction, ApplicationStateInfo errors)
        {
            try
            {
                // Archive saves skip references and PPS assignments entirely and report success.
                if (saveMode == ZkEnum.SaveMode.Archive)
                {
                    return true;
                }

                // Passes the caller's lock and transaction flags through, whereas the private
                // reference helper always uses lock true and no own transaction.
                if (!BelegReferenzenHelper.SaveBelegZusatzkostenReferenzen(man, beleg, saveMode, lockBeleg, useOwnTransaction, errors))
                {
                    var errorMessage = string.Format(Properties.Resources.ZusatzkostenSpeichernFehlgeschlagenX0, "Fehler bei Belegzuordnung (Zusatzkosten-Referenzen).");
                    // The message is recorded in the caller's error list before throwing, so it
                    // remains available even though the exception ends the method.
                    errors.AppendError(25020, errorMessage);
                    throw new OfficeLineException(errorMessage);
                }

                if (!BelegZuordnungPpsHelper.BelegAfterSave(man, beleg, saveMode, lockBeleg, useOwnTransaction, errors))
                {
                    var errorMessage = string.Format(Properties.Resources.ZusatzkostenSpeichernFehlgeschlagenX0, "Fehler bei Belegzuordnung FA-Belege.");
                    errors.AppendError(25020, errorMessage);
                    throw new OfficeLineException(errorMessage);
                }

                // Copies the collected messages into the document's errors, unless the caller
                // passed beleg.Errors itself, which would copy the list onto itself.
                if (!ReferenceEquals(errors, beleg.Errors))
                    errors.CopyTo(beleg.Errors);

                return true;
            }
            catch (Exception ex)
            {
                // Unlike the other entry points, this handler only logs and rethrows; it does not
                // append the exception to beleg.Errors.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Funktion für BelegDelete bzw. ZusatzkostenFinanzen-Funktionen.
        /// </summary>
        /// <remarks>
        /// Mandanten
        /// &lt;Fehlerbehandlung&gt;:
        /// Exception throwen.
        /// </remarks>
        public static void BelegDeleteZusatzkosten(Mandant man, Beleg beleg)
        {
            try
            {
                // Passing false bases the deletion on the current cost collection rather than the
                // one returned by GetBelegZusatzkostenLoad.
                DeleteRueckstellungen(man, beleg, false);

                // Deletes the stored costs by the document's handle, or by its new handle when it
                // has none, together with its entry type and change number.
                Zusatzkosten.DataAccess.ZusatzkostenData.DeleteZusatzkosten(man, beleg.GetHandleOrHandleNew(),
                    beleg.Erfassungsart, ZkEnum.SaveMode.Standard, beleg.AenderungsNummer);

                #region BelegZuordnungen löschen

                // The charge helper fills this list across all positions, so the collected batch
                // numbers are processed once after the loop instead of once per position.
                IList<string> chargenNummernList = new List<string>();
                IList<int> faHandlerList = new List<int>();

                // Only standard positions carry batch and PPS assignments here; other position
                // types are skipped.
                foreach (BelegPosition belegPos in beleg.Positionen.Where(p => p.Positionstyp == Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Standard))
                {
                    BelegZuordnungChargeHelper.DeleteBelegZuordnungChargen(man, belegPos, chargenNummernList);
                    BelegZuordnungPpsHelper.DeleteBelegZuordnungPps(man, belegPos);
                }

                // ChargenBehandeln is called only when at least one batch number was collected.
                if (chargenNummernList.Any())
                    BelegZuordnungChargeHelper.ChargenBehandeln(man, chargenNummernList);

                if (faHandlerList.Any())
                    BelegZuordnungPpsHelper.FaBelegeBehandeln(man, faHandlerList);

                #endregion BelegZuordnungen löschen
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                beleg?.Errors.AppendException(ex);
                throw;
            }
        }

        /// <summary>
        /// Funktion für BelegAfterDelete bzw. ZusatzkostenFinanzen-Funktionen.
        /// </summary>
        /// <remarks>
        /// Mandanten
        /// &lt;Fehlerbehandlung&gt;:
        /// Exception throwen.
        /// </remarks>
        public static bool BelegAfterDelete(Mandant man, Beleg beleg, bool useOwnTransaction, ApplicationStateInfo errors)
        {
            try
            {
                #region FA Belegzuordnung

                // After delete, only the PPS assignments are handled; costs and provisions were
                // removed in BelegDeleteZusatzkosten.
                if (!BelegZuordnungPpsHelper.BelegAfterDelete(man, beleg, useOwnTransaction, errors))
                {
                    var errorMessage = string.Format(Properties.Resources.ZusatzkostenLoeschenFehlgeschlagenX0, "Fehler bei Belegzuordnung FA-Belege löschen.");
                    errors.AppendError(25020, errorMessage);
                    throw new OfficeLineException(errorMessage);
                }

                #endregion FA Belegzuordnung

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                beleg?.Errors.AppendException(ex);
                throw;
            }
        }

        /// <summary>
        /// Überträgt die Positionszuordnungen der Zusatzkosten nach einer Belegübernahme auf die Positionen des neuen Belegs.
        /// </summary>
        /// <remarks>
        /// Mandanten
        /// &lt;Fehlerbehandlung&gt;:
        /// Exception throwen.
        /// </remarks>
        public static void AfterTransformZusatzkosten(Mandant man, Beleg beleg, Beleg ursprungsBeleg)
        {

            try
            {
                // Both documents' cost collections are read, so that each split of the new
                // document can be bound to the new position derived from the source position.
                ZusatzkostenCollection belegZkCollection = BasicFunctions.GetBelegZusatzkosten(man, beleg);
                ZusatzkostenCollection ursprungsBelegZkCollection = BasicFunctions.GetBelegZusatzkosten(man, ursprungsBeleg);

                // If either document has no cost collection, there is nothing to transfer and the
                // method returns without validating.
                if (belegZkCollection == null || ursprungsBelegZkCollection == null)
                    return;

                foreach (var zkItemUrsprung in ursprungsBelegZkCollection)
                {
                    // Items are matched by display index, cost type, creditor and provision id;
                    // the first match wins, so source items sharing all four values map to the
                    // same target item.
                    var zkItem = belegZkCollection.FirstOrDefault(p => p.AnzeigeIndex == zkItemUrsprung.AnzeigeIndex &&
                      p.Kostenart == zkItemUrsprung.Kostenart && p.Kreditor == zkItemUrsprung.Kreditor && p.RueckstellungId == zkItemUrsprung.RueckstellungId);

                    // A source item without a counterpart aborts the transfer with code 25020.
                    if (zkItem == null)
                    {
                        throw new OfficeLineException(25020, "Zusatzkosten-Item '" + zkItemUrsprung.Kostenart + "' nicht vorhanden.");
                    }
                    foreach (var zkSplitItemUrsprung in zkItemUrsprung.ZusatzkostenSplit)
                    {
                        // Target splits that are not yet bound have PosHandle 0 and a PosKey of
                        // "_" followed by the source position handle; for example, a source split
                        // on handle 57 matches the target split with PosKey "_57".
                        var zkSplitItem = zkItem.ZusatzkostenSplit.FirstOrDefault(p => p.ParentPosInfo.PosHandle == 0 && p.ParentPosInfo.PosKey == string.Format("_{0}", zkSplitItemUrsprung.ParentPosInfo.PosHandle));

                        if (zkSplitItem == null)
                        {
                            throw new OfficeLineException(25020, string.Format("Zusatzkosten-Split-Item '{0}' - {1} nicht vorhanden.", zkItemUrsprung.Kostenart, zkSplitItemUrsprung.ParentPosInfo.PosHandle));
                        }

                        // The new position is the one whose HandleReferenz equals the source
                        // handle; in the example above, the position referencing 57.
                        var belegPos = beleg.Positionen.FirstOrDefault(p => p.HandleReferenz == zkSplitItemUrsprung.ParentPosInfo.PosHandle);

                        if (belegPos == null)
                        {
                            throw new OfficeLineException(25020, string.Format("Beleg-Position zu Referenz '{0}' nicht vorhanden.", zkSplitItemUrsprung.ParentPosInfo.PosHandle));
                        }

                        // Replaces the placeholder position info with info built from the new
                        // position.
                        zkSplitItem.ParentPosInfo = new ZusatzkostenPositionsInfo(belegPos);
                    }
                }

                #region Validate Zusatzkosten-PosKeys

                // Both key lists cover standard positions only, so a split bound to any other
                // position type fails the check below.
                var posCollectionKeyList = beleg.Positionen.Where(p => p.Positionstyp == Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Standard).Select(c => c.CollectionKey).ToList();
                var posCollectionKeyNewList = beleg.Positionen.Where(p => p.Positionstyp == Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Standard).Select(c => c.CollectionKeyWithoutNewHandle).ToList();

                // Only splits still with PosHandle 0 are checked; each must match a standard
                // position by both its PosKey and its PosKeyWithoutNewHandle, otherwise the
                // transfer fails.
                if (belegZkCollection.Any(z => z.ZusatzkostenSplit.Any(s => s.ParentPosInfo.PosHandle == 0 && (!posCollectionKeyList.Contains(s.ParentPosInfo.PosKey) || !posCollectionKeyNewList.Contains(s.ParentPosInfo.PosKeyWithoutNewHandle)))))
                {
                    throw new OfficeLineException(25020, "Es sind nicht Zusatzkosten ohne Bezug zu Positionen vorhanden.");
                }

                #endregion Validate Zusatzkosten-PosKeys
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                beleg?.Errors.AppendException(ex);
                throw;
            }
        }

        /// <summary>
        /// Funktion für BelegSave bzw. ZusatzkostenFinanzen-Funktionen.
        /// </summary>
        /// <remarks>
        /// Mandanten
        /// &lt;Fehlerbehandlung&gt;:
        /// Exception throwen.
        /// </remarks>
        public static void CreateRueckstellungen(Mandant man, Beleg beleg)
        {
            // Declared outside the try block so that catch and finally can reach the helper.
            RueckstellHelper rh = null;
            try
            {
                // Document types configured without provisions return before any helper is
                // created, so finally has nothing to dispose.
                if (BasicFunctions.GetBelegartZusatzkostenRueckstellungenModus(man, beleg.Belegart.Kennzeichen, beleg.Erfassungsart) ==
                    ZkEnum.ZusatzkostenBelegartRueckstellungenModus.BelegartOhneRueckstellungen)
                    return;
                rh = new RueckstellHelper();
                rh.CreateRueckstellungen(man, beleg);
                // Errors collected by the helper are turned into one exception carrying their
                // summary.
                if (rh.Errors.Count > 0) throw new OfficeLineException("Rückstellungen erzeugen fehlgeschlagen. " + rh.Errors.GetDescriptionSummary());
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // Copies the client's application state messages into the helper's error list
                // before finally disposes it.
                if (rh != null) man.ApplicationStateInfo.CopyTo(rh.Errors);
                throw;
            }
            finally
            {
                // Runs on success and failure; after the early return rh is still null, so nothing
                // is disposed.
                rh?.Dispose();
            }
        }

        /// <summary>
        /// Funktion für BelegDelete bzw. ZusatzkostenFinanzen-Funktionen.
        /// </summary>
        /// <remarks>
        /// Mandanten
        /// &lt;Fehlerbehandlung&gt;:
        /// Exception throwen.
        /// </remarks>
        public static void DeleteRueckstellungen(Mandant man, Beleg beleg, bool deleteZkLoad)
        {
            RueckstellHelper rh = null;
            try
            {
                // Same early return as in CreateRueckstellungen, so deleting and creating are
                // skipped for the same document types.
                if (BasicFunctions.GetBelegartZusatzkostenRueckstellungenModus(man, beleg.Belegart.Kennzeichen, beleg.Erfassungsart) ==
                    ZkEnum.ZusatzkostenBelegartRueckstellungenModus.BelegartOhneRueckstellungen)
                    return;
                rh = new RueckstellHelper();
                // True uses the collection from GetBelegZusatzkostenLoad, which the save path
                // requests; false uses the current collection, which the delete path requests.
                if(deleteZkLoad)
                    rh.DeleteRueckstellungen(man, beleg, BasicFunctions.GetBelegZusatzkostenLoad(man, beleg), true);
                else
                    rh.DeleteRueckstellungen(man, beleg, BasicFunctions.GetBelegZusatzkosten(man, beleg), false);
                // Any error reported by the helper aborts with a summary, before the success-path
                // disposal below.
                if (rh.Errors.Count > 0) throw new OfficeLineException("Rückstellungen löschen fehlgeschlagen. " + rh.Errors.GetDescriptionSummary());
                // Disposing and clearing rh on success makes the Dispose call in finally a no-op;
                // after an exception, finally disposes the helper instead.
                rh.Dispose();
                rh = null;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                if (rh != null) man.ApplicationStateInfo.CopyTo(rh.Errors);
                throw;
            }
            finally
            {
                rh?.Dispose();
            }
        }

        /// <param name="man">Mandant</param>
        /// <param name="beleg">Beleg</param>
        /// <param name="zm">Zusatzkosten-Manager</param>
        public static void RefreshBelegRahmenvertraege(Mandant man, Beleg beleg, ZusatzkostenManager zm)
        {
            // PS1-8091: Der Rahmenvertrag kann nachträglich im Einkauf zugeordnet oder wieder entfernt werden. 
            // Dafür muss die Kalkulationsbasis des Rahmenvertrags bzw. keine Kalkulationsbasis ermittelt werden.

            #region Parameter-Prüfung

            if (man == null) throw new ArgumentNullException("man");
            // Each null argument is rejected before the license check, so the exception occurs
            // even when the option is unavailable.
            if (beleg == null) throw new ArgumentNullException("beleg");
            if (zm == null) throw new ArgumentNullException("zm");

            #endregion Parameter-Prüfung

            // Without the framework-contract license option nothing is changed.
            if (!Renlarex.Licensing.OfficeLine.LicenseService.LicenseInfo.OptionAvailable(Renlarex.Licensing.OfficeLine.LicenseOptionsWawi.Rahmenvertraege))
                return;

            // Positions are refreshed one at a time; each call reads its document through
            // pos.Parent.
            foreach (BelegPosition pos in beleg.Positionen.Where(p => p.Positionstyp == Renlarex.OfficeLine.Wawi.Tools.Positionstyp.Standard))
                RefreshPositionRahmenvertraege(man, zm, pos);
        }

        /// <param name="man">Mandant</param>
        /// <param name="zm">Zusatzkosten-Manager</param>
        /// <param name="pos">Belegposition</param>
        public static void RefreshPositionRahmenvertraege(Mandant man, ZusatzkostenManager zm, BelegPosition pos)
        {
            // PS1-8091: Der Rahmenvertrag kann nachträglich im Einkauf zugeordnet oder wieder entfernt werden. 
            // Dafür muss die Kalkulationsbasis des Rahmenvertrags bzw. keine Kalkulationsbasis ermittelt werden.

            #region Parameter-Prüfung

            if (man == null) throw new ArgumentNullException("man");
            // pos is not checked for null; it is first dereferenced after the license check.
            if (zm == null) throw new ArgumentNullException("zm");

            #endregion Parameter-Prüfung

            if (!Renlarex.Licensing.OfficeLine.LicenseService.LicenseInfo.OptionAvailable(Renlarex.Licensing.OfficeLine.LicenseOptionsWawi.Rahmenvertraege))
                return;

            try
            {
                #region Vorbereitung/Parameter

                // Cost items emptied below are removed from this document collection, not from a
                // copy.
                ZusatzkostenCollection zkCollection = zm.GetBelegZusatzkosten(man, pos.Parent);
                // A value of 0 means the position has no contract; values above 0 identify an
                // assigned one, and only these cases are tested below.
                int ravId = BasicFunctions.GetPositionRahmenvertragId(pos);

                // Zusatzkosten-Items merken, deren Kalkulationsbasis neu ermittelt werden muss
                IList<ZusatzkostenItem> zki_RefreshKalkBasisList = new List<ZusatzkostenItem>();

                #endregion Vorbereitung/Parameter

                #region Kalkulationsbasis mit Rahmenvertrag initialisieren

                // The calculator is rebuilt when it is not valid for this document, so its
                // contract list always belongs to the current document.
                if (!zm.BelegCalculatorGueltig(pos.Parent))
                    zm.BelegCalculator = new BelegCalculator(man, pos.Parent);

                // Loads a contract only once per calculator; the second ContainsKey guards against
                // a loaded item whose Id is already present.
                if (ravId > 0 && !zm.BelegCalculator.RahmenvertraegeList.ContainsKey(ravId))
                {
                    RahmenvertragItem ravItem = Zusatzkosten.DataAccess.RahmenvertragData.Get(man, ravId);
                    if (ravItem != null && !zm.BelegCalculator.RahmenvertraegeList.ContainsKey(ravItem.Id))
                        zm.BelegCalculator.RahmenvertraegeList.Add(ravItem.Id, ravItem);
                }

                #endregion Kalkulationsbasis mit Rahmenvertrag initialisieren

                #region Zusatzkosten- und Rahmenvertragsinformationen 

                IList<ZusatzkostenSplitItem> zkSplitItems = zm.GetPositionZusatzkostenSplitItems(man, pos);

                bool isRvPosSplitItemDifferent = false;
                bool isRvSplitItemFoundNull = false;

                // Iterates backwards because splits are removed from zkSplitItems inside the loop;
                // with three items, removing index 2 leaves indexes 1 and 0 still valid.
                for (int zkSplitItemIndex = zkSplitItems.Count() - 1; zkSplitItemIndex >= 0; zkSplitItemIndex += -1)
                {
                    ZusatzkostenSplitItem zkSplitItemPos = zkSplitItems[zkSplitItemIndex];
                    // True when the split's contract handle differs from the position's, including
                    // a split with a contract on a position without one.
                    bool isRvIdDifferent = !Equals(zkSplitItemPos.RahmenvertragsHandle, ravId);

                    #region RavId-Informationen ermitteln

                    // Flags the case where the position has no contract but at least one split
                    // still carries one.
                    if (!isRvSplitItemFoundNull && ravId == 0)
                    {
                        if (zkSplitItemPos.RahmenvertragsHandle > 0)
                            isRvSplitItemFoundNull = true;
                    }

                    // Flags the case where the position has a contract but at least one split
                    // carries a different one or none.
                    if (!isRvPosSplitItemDifferent && ravId > 0)
                    {
                        if (!Equals(zkSplitItemPos.RahmenvertragsHandle, ravId))
                            isRvPosSplitItemDifferent = true;
                    }

                    #endregion RavId-Informationen ermitteln

                    #region Rahmenvertrags-Informationen in ZK-Item aktualisieren bzw. ZK-Split-Item entfernen

                    // Every split whose contract differs is removed from its cost item and from
                    // the local list.
                    if (isRvIdDifferent)
                    {
                        ZusatzkostenItem zkItem = zkSplitItemPos.ParentCollection.ParentZusatzkostenItem;

                        zkItem.ZusatzkostenSplit.Remove(zkSplitItemPos);
                        zkSplitItems.Remove(zkSplitItemPos);

                        // An item that still has splits is queued for a price refresh; an item
                        // left empty is removed from the document collection and dropped from the
                        // queue.
                        if (zkItem.ZusatzkostenSplit.Any())
                        {
                            if (!zki_RefreshKalkBasisList.Contains(zkItem))
                                zki_RefreshKalkBasisList.Add(zkItem);
                        }
                        else
                        {
                            zkCollection.RemoveByKey(zkItem.CollectionKey);
                            if (zki_RefreshKalkBasisList.Contains(zkItem))
                                zki_RefreshKalkBasisList.Remove(zkItem);
                        }
                    }

                    #endregion Rahmenvertrags-Informationen in ZK-Item aktualisieren bzw. ZK-Split-Item entfernen
                }

                // Es sind bereits Rahmenvertragsinformationen in Zusatzkosten-Positionszuordnungen vorhanden obwohl keine im Beleg vorhanden sind bzw. weil Rahmenvertrag sich ändern/ableiten lässt
                if (isRvSplitItemFoundNull | isRvPosSplitItemDifferent)
                {
                    // When either flag is set, the position's costs are reinitialized and every
                    // item returned is queued once, without duplicates.
                    IList<ZusatzkostenItem> zkPosi = zm.InitPositionZusatzkosten(man, pos);

                    foreach (ZusatzkostenItem zkItemRefresh in zkPosi)
                    {
                        if (!zki_RefreshKalkBasisList.Contains(zkItemRefresh))
                            zki_RefreshKalkBasisList.Add(zkItemRefresh);
                    }
                }

                if (zki_RefreshKalkBasisList.Any())
                {
                    // Prices are refreshed per queued item first, then the position is
                    // recalculated once with the updated prices.
                    foreach (var zkItem in zki_RefreshKalkBasisList)
                        zm.RefreshEinzelpreis(man, pos.Parent, zkItem, false);

                    ZusatzkostenManager.RecalculateBelegposition(zkCollection, pos, false);
                    // Clears only the local queue; the refreshed items stay in the collection.
                    zki_RefreshKalkBasisList.Clear();
                }

                #endregion Zusatzkosten- und Rahmenvertragsinformationen 
            }
            catch (Exception ex)
            {
                // Logs and rethrows without appending to the document's errors.
                TraceLog.LogException(ex);
                throw;
            }
        }

        #region Private methods

        /// <summary>
        /// Saves references with locking on and no own transaction into a fresh error list, copies
        /// those messages into beleg.Errors, and converts any exception into false.
        /// </summary>
        private static bool BelegSaveZusatzkostenReferenzen(Mandant man, Beleg beleg, ZkEnum.SaveMode saveMode)
        {
            try
            {
                var errors = new ApplicationStateInfo();
                var returnValue = BelegReferenzenHelper.SaveBelegZusatzkostenReferenzen(man, beleg, saveMode, true, false, errors);
                errors.CopyTo(beleg.Errors);
                return returnValue;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                beleg?.Errors.AppendException(ex);
                return false;
            }
        }

        private static bool BelegSaveZusatzkostenBelegZuordnung(Mandant man, Beleg beleg, ZkEnum.SaveMode saveMode)
        {
            try
            {
                ApplicationStateInfo errors = new ApplicationStateInfo();
                bool returnValue = true;
                // The &= operator does not short-circuit, so the PPS save still runs after a
                // failed batch save; the result is true only when both succeed.
                returnValue &= BelegZuordnungChargeHelper.SaveBelegZuordnungChargen(man, beleg, saveMode, true, false, errors);
                returnValue &= BelegZuordnungPpsHelper.SaveBelegZuordnungPps(man, beleg, saveMode, true, false, errors);
                // Messages from both helpers reach the document, even when the combined result is
                // false.
                errors.CopyTo(beleg.Errors);
                return returnValue;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                beleg?.Errors.AppendException(ex);
                return false;
            }
        }

        #endregion Private methods
    }
}
