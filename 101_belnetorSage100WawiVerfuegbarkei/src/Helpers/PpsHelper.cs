/*
 * Keeps production orders in step with the documents that cause them. Cached orders go through two
 * passes. The prepare pass marks zero-quantity orders for deletion and, for the rest, undoes
 * loading, drops empty causers, recalculates and schedules. The second pass saves, loads and saves
 * again. Other methods load a position's not-yet-loaded orders and fill in the handles of causers
 * that carry only a UUID. Every method logs exceptions and rethrows them.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Linq;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using Beleg = Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg;
using BelegPosition = Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers
{
    public static class PpsHelper
    {
        internal static void SynchFertigungsAuftraege(FaBelegeCache fasList, bool prepare)
        {
            try
            {
                if (fasList == null || !fasList.Any())
                    return;

                foreach (var faBeleg in fasList.Values)
                {
                    if (prepare)
                    {
                        if (faBeleg.Fertigungsmenge == 0)
                            // add to delete for Save 
                            faBeleg.Delete();
                    }

                    // Zero-quantity orders are skipped in both passes, so a deleted order gets no
                    // rescheduling or loading.
                    if (faBeleg.Fertigungsmenge == 0)
                        continue;

                    if (prepare)
                    {
                        // Already loaded orders are unloaded before rescheduling, and the second
                        // pass loads them again.
                        if (faBeleg.IstEingelastet)
                            faBeleg.EinlastenUndo();

                        // remove empty Verursacher
                        faBeleg.RemoveEmptyVerursacher();

                        faBeleg.Recalc();
                        faBeleg.Terminieren();
                    }
                    else
                    {
                        // Saved both before and after Einlasten, so the scheduled state and the
                        // loaded state are each written.
                        faBeleg.Save();
                        faBeleg.Einlasten();
                        faBeleg.Save();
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
        /// Loads each not-yet-loaded order caused by the position with the given causer type. A
        /// failed load appends error 25020 naming positionsNr and the order's error summary, copies
        /// its errors and leaves that order unsaved. Successful loads are saved, and errors is
        /// touched only on failure.
        /// </summary>
        internal static void EinlastenFertigungsAuftraege(Mandant man, int belPosId, string positionsNr, DispositionBedarfsverursacher verursacherTyp, ApplicationStateInfo errors)
        {
            try
            {
                var fasList = PpsData.GetNotEingelasteteFaBelege(man, belPosId, verursacherTyp);
                // A null result means there is nothing to load, and an empty list just skips the
                // loop.
                if (fasList == null)
                    return;

                foreach (var faBeleg in fasList)
                {
                    if (!faBeleg.Einlasten(false))
                    {
                        errors.AppendError(25020, string.Format(Properties.Resources.ErrFertigungsauftragEinlasten, positionsNr, faBeleg.Errors.GetDescriptionSummary()));
                        faBeleg.Errors.CopyTo(errors);
                        continue;
                    }
                    faBeleg.Save();
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Fills in BestellungErp causers whose handle is still 0 and whose Uuid is not blank. Each
        /// takes the handle and process-position handle of the document position with that $uuid,
        /// and causers with no match stay at 0.
        /// </summary>
        internal static void SynchBelegVerursacher(Beleg faBeleg, Renlarex.OfficeLine.Wawi.BelegEngine.Beleg beleg)
        {
            try
            {
                if (!faBeleg.VerursacherCollection.Any())
                    return;

                foreach (var verursacher in faBeleg.VerursacherCollection)
                {
                    // valid Verursacher of Erp-Wawi or Pps
                    if (verursacher.VerursacherTyp != DispositionBedarfsverursacher.BestellungErp || verursacher.VerursacherHandle != 0)
                        continue;

                    // UUID not in orig Class !?
                    var verursacherExt = verursacher as BelegVerursacherMitUid;
                    if (verursacherExt == null)
                        continue;
                    if (string.IsNullOrWhiteSpace(verursacherExt.Uuid))
                        continue;
                    // find belegposition
                    var belpos = BelegHelper.GetBelegPositionByUuid(beleg, verursacherExt.Uuid);
                    if (belpos == null)
                        continue;

                    // synch
                    SynchBelegVerursacherPosWawi(verursacherExt, belpos.Handle, belpos.VorgangspositionsHandle);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Works like the overload above but for PPSAuftrag causers. The handles come from the
        /// causing order: its position handle and its StrukturHandle.
        /// </summary>
        internal static void SynchBelegVerursacher(Beleg faBeleg, Beleg faVerursacher)
        {
            try
            {
                if (!faBeleg.VerursacherCollection.Any())
                    return;

                foreach (var verursacher in faBeleg.VerursacherCollection)
                {
                    // valid Verursacher of Erp-Wawi or Pps
                    if (verursacher.VerursacherTyp != DispositionBedarfsverursacher.PPSAuftrag || verursacher.VerursacherHandle != 0)
                        continue;

                    // UUID not in orig Class !?
                    var verursacherExt = verursacher as BelegVerursacherMitUid;
                    if (verursacherExt == null)
                        continue;
                    if (string.IsNullOrWhiteSpace(verursacherExt.Uuid))
                        continue;
                    // find belegposition
                    var belpos = GetBelegPositionByUuid(faVerursacher, verursacherExt.Uuid);
                    if (belpos == null)
                        continue;
                    // synch
                    SynchBelegVerursacherPosPps(verursacherExt, belpos.BelegPositionsHandle, faVerursacher.StrukturHandle);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        internal static void SynchBelegVerursacherPosWawi(BelegVerursacher verursacher, Int32 belPosId, Int32 vorPosId)
        {
            verursacher.VerursacherHandle = belPosId;
            verursacher.ReferenzHandle = vorPosId;
        }

        internal static void SynchBelegVerursacherPosPps(BelegVerursacher verursacher, Int32 belPosId, Int32 strukturId)
        {
            verursacher.VerursacherHandle = belPosId;
            verursacher.ReferenzHandle = strukturId;
        }

        /// <summary>
        /// Production-order counterpart of BelegHelper.GetBelegPositionByUuid, using the same
        /// case-insensitive $uuid match and returning null when none matches.
        /// </summary>
        public static BelegPosition GetBelegPositionByUuid(Beleg beleg, string uid)
        {
            // find belegpositionen to update
            return beleg.Positionen.FirstOrDefault(p => p.Bag != null
                                                       && p.Bag.ExistParameter("$uuid")
                                                       && string.Equals(p.Bag.StringValues["$uuid"], uid, StringComparison.InvariantCultureIgnoreCase));
        }
    }
}
