/*
 * Receives every GARRITIX callback through Entry, which switches on the context's list id, casts
 * the context to the type that event supplies and passes its Mandant, Beleg, position, container
 * or invoice to one private handler. Most handlers forward to EKBelegErfassungZubehoerHelper,
 * BelegManager, ZubehoerManager or HandelsstuecklistenManager. Each manager is created anew inside
 * the handler that uses it, so this class keeps no state between events. Every handler except
 * VKBelegBeforeFibuUebergabe logs an exception and rethrows it. Entry then logs it again and
 * reports failure by returning false, while a handled or unmatched list id returns true.
 */
using System;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Belegsteuerung.BusinessLogic;
using belnetor.Sage100.Wawi.Belegsteuerung.Helper;
using belnetor.Sage100.Wawi.Belegsteuerung.Zubehoer;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Wawi.Services;
using BelegManager = belnetor.Sage100.Wawi.Belegsteuerung.BusinessLogic.BelegManager;

namespace belnetor.Sage100.Wawi.Belegsteuerung.GARRITIX
{
    /// <summary>
    /// Single entry point for all registered GARRITIX events; each event id is routed to a handler by
    /// its list id.
    /// </summary>
    public class GarritixHandler : IGarritixCallback
    {
        /// <summary>
        /// Returns true when the list id was handled or matched no case, and false when any handler
        /// threw. Each case uses the as operator, so a context that is not of the expected type
        /// yields null. The member access that follows then throws a NullReferenceException, which
        /// reaches the catch below and also produces false.
        /// </summary>
        public bool Entry(IGarritixContext context)
        {
            try
            {
                // Several list ids share one case when their events deliver the same context type.
                // For example, Vorgang_nach_Übernehmen and Angebot_nach_Übernehmen both arrive as
                // GarritixContextBelegTransform and both go to BelegTransform.
                switch (context.ListId)
                {
                    case GarritixDefinitionManager.GarritixListId.Vorgang_nach_Übernehmen:      // EK-Vorgang
                    case GarritixDefinitionManager.GarritixListId.Angebot_nach_Übernehmen:      // VK-Angebot
                        var garritixContextBelegTransform = context as GarritixContextBelegTransform;
                        // QuellbelegHandle is passed on as quellBelId, which BelegManager receives
                        // for both takeover steps in BelegTransform.
                        BelegTransform(garritixContextBelegTransform.Mandant, garritixContextBelegTransform.Beleg, garritixContextBelegTransform.QuellbelegHandle);
                        break;

                    case GarritixDefinitionManager.GarritixListId.Beleg_nach_Übernehmen: // Beleg_nach_Übernehmen
                    case GarritixDefinitionManager.GarritixListId.Bestellung_nach_Übernehmen:  // EK-Bestellung
                        var garritixContextProxyBelegTransformVorgang = context as GarritixContextBelegProxyAfterTransformVorgang;
                        // This context supplies no source handle, so VorgangTransform works only
                        // from the transformed Beleg.
                        VorgangTransform(garritixContextProxyBelegTransformVorgang.Mandant, garritixContextProxyBelegTransformVorgang.Beleg);
                        break;

                    case GarritixDefinitionManager.GarritixListId.Lieferavis_Vorgang_Position_nach_Übernehmen:       // EK-Vorgang-Position
                    case GarritixDefinitionManager.GarritixListId.Bestell_Angebot_Position_nach_Übernehmen:          // EK-Bestellung-Position
                        var garritixContextBelegPosition = context as GarritixContextBelegPosition;
                        // Both position events go through BelegPositionLoadForTransform, which
                        // handles the delivery date first and then loads accessory data.
                        BelegPositionLoadForTransform(garritixContextBelegPosition.Mandant, garritixContextBelegPosition.BelegPosition);
                        break;

                    case GarritixDefinitionManager.GarritixListId.Lieferavis_Beleg_nach_Übernehmen: // EK-Lieferavis-Beleg
                    case GarritixDefinitionManager.GarritixListId.Lieferschein_Beleg_nach_Übernehmen: // VK-Lieferschein-Beleg
                        var garritixContextProxyBelegTransform = context as GarritixContextBelegProxyAfterTransform;
                        // UrsprungBelegHandle is passed as the quellBelId parameter of
                        // BelegProxyAfterTransform.
                        BelegProxyAfterTransform(garritixContextProxyBelegTransform.Mandant, garritixContextProxyBelegTransform.Beleg, garritixContextProxyBelegTransform.UrsprungBelegHandle);
                        break;

                    case GarritixDefinitionManager.GarritixListId.Vorgang_Position_Artikel_setzen:  // EK-Vorgang-Position
                        var garritixContextBelegPositionSetArtikel = context as GarritixContextBelegPosition;
                        BelegPositionSetArtikel(garritixContextBelegPositionSetArtikel.Mandant, garritixContextBelegPositionSetArtikel.BelegPosition);
                        break;

                    case GarritixDefinitionManager.GarritixListId.Vorgang_Position_Neuberechnen:   // EK-Vorgang-Position
                        var garritixContextBelegPositionRecalc = context as GarritixContextBelegPosition;
                        // Recalculation is the only position event here that also hands over the
                        // Beleg. BelegPositionRecalculate needs it to read the Beleg's GARRITIX
                        // parameters and to build a ZubehoerManager for that Beleg and position.
                        BelegPositionRecalculate(garritixContextBelegPositionRecalc.Mandant, garritixContextBelegPositionRecalc.Beleg, garritixContextBelegPositionRecalc.BelegPosition);
                        break;

                    case GarritixDefinitionManager.GarritixListId.Beleg_Positionen_kopieren:                        // Beleg-Position
                        var garritixContextBelegPositionCopyValues = context as GarritixContextBelegPositionCopy;
                        // Only PositionTo, the target of the copy, is forwarded; the source
                        // position of the context is not used.
                        BelegPositionCopyValues(garritixContextBelegPositionCopyValues.Mandant, garritixContextBelegPositionCopyValues.PositionTo);
                        break;

                    case GarritixDefinitionManager.GarritixListId.Beleg_Positionen_klonen:                          // Beleg-Position
                        var garritixContextBelegPositionClone = context as GarritixContextBelegPositionCopy;
                        BelegPositionClone(garritixContextBelegPositionClone.Mandant, garritixContextBelegPositionClone.PositionTo);
                        break;

                    case GarritixDefinitionManager.GarritixListId.Beleg_Prüfen:                                    // Beleg
                        var garritixContextBelegBeforeSave = context as GarritixContextBelegBeforeSave;
                        BelegBeforeSave(garritixContextBelegBeforeSave.Mandant, garritixContextBelegBeforeSave.Beleg);
                        break;

                    case GarritixDefinitionManager.GarritixListId.Beleg_Laden:                                     // Beleg
                        var garritixContextBeleg = context as GarritixContextBeleg;
                        BelegLoad(garritixContextBeleg.Mandant, garritixContextBeleg.Beleg);
                        break;

                    case GarritixDefinitionManager.GarritixListId.Beleg_Service_Call:                              // EK-Vorgang
                    case GarritixDefinitionManager.GarritixListId.Beleg_Service_nach_Call:                         // EK-Vorgang
                        var garritixContextBelegProxyServiceCall = context as GarritixContextBelegProxyServiceCall;
                        // Both the call event and the after-call event go to the same method. That
                        // method chooses its action by the ServiceCall string only, not by which
                        // of the two list ids fired, so a name handled there runs on both events.
                        BelegProxyServiceCall(garritixContextBelegProxyServiceCall.Mandant, garritixContextBelegProxyServiceCall.Beleg, garritixContextBelegProxyServiceCall.ServiceCall);
                        break;

                    case GarritixDefinitionManager.GarritixListId.BelegBelegProxyBelegToContainerVk:               // VK- Angebot, Auftrag, Lieferschein, Rechnung
                        var garritixContextBelegProxyBelegToContainerVk = context as GarritixContextBelegProxyBelegToContainer;
                        // The Beleg-level proxy cases pass the Beleg together with its
                        // DataContainer, and each direction of the transfer has its own list id
                        // and handler.
                        BelegProxyBelegToContainer(garritixContextBelegProxyBelegToContainerVk.Mandant, garritixContextBelegProxyBelegToContainerVk.Beleg, garritixContextBelegProxyBelegToContainerVk.DataContainer);
                        break;

                    case GarritixDefinitionManager.GarritixListId.BelegBelegProxyContainerToBelegEk:               // EK-Angebot, Vorgang, Bestellung, Lieferavis
                        var garritixContextBelegProxyBelegToContainerEk = context as GarritixContextBelegProxyContainerToBeleg;
                        BelegProxyContainerToBeleg(garritixContextBelegProxyBelegToContainerEk.Mandant, garritixContextBelegProxyBelegToContainerEk.Beleg, garritixContextBelegProxyBelegToContainerEk.DataContainer);
                        break;

                    case GarritixDefinitionManager.GarritixListId.EKBelegPositionProxyBelegPositionToContainerPosition:     // EK-Angebot, Vorgang, Bestellung, Lieferavis
                        var garritixContextBelegPositionProxyBelegPositionToContainerPositionEk = context as GarritixContextBelegPositionProxyBelegPositionToContainerPosition;
                        // The EK position proxy cases hand over Mandant, Beleg, the BelegPosition
                        // and its DataContainer position, one case per direction.
                        EKBelegPositionProxyBelegPositionToContainerPosition(garritixContextBelegPositionProxyBelegPositionToContainerPositionEk.Mandant, garritixContextBelegPositionProxyBelegPositionToContainerPositionEk.Beleg, garritixContextBelegPositionProxyBelegPositionToContainerPositionEk.Position, garritixContextBelegPositionProxyBelegPositionToContainerPositionEk.DataContainerPosition);
                        break;

                    case GarritixDefinitionManager.GarritixListId.EKBelegPositionProxyContainerPositionToBelegPosition:     // EK-Angebot, Vorgang, Bestellung, Lieferavis
                        var garritixContextBelegPositionProxyBelegPositionToContainerPositionEkRückwärts = context as GarritixContextBelegPositionProxyContainerPositionToBelegPosition;
                        EKBelegPositionProxyContainerPositionToBelegPosition(garritixContextBelegPositionProxyBelegPositionToContainerPositionEkRückwärts.Mandant, garritixContextBelegPositionProxyBelegPositionToContainerPositionEkRückwärts.Beleg, garritixContextBelegPositionProxyBelegPositionToContainerPositionEkRückwärts.Position, garritixContextBelegPositionProxyBelegPositionToContainerPositionEkRückwärts.DataContainerPosition);
                        break;

                    case GarritixDefinitionManager.GarritixListId.VKBelegPositionProxyBelegPositionToContainerPosition:     // VK-Angebot, Auftrag, Lieferschein, Rechnung
                        var garritixContextBelegPositionProxyBelegPositionToContainerPositionVk = context as GarritixContextBelegPositionProxyBelegPositionToContainerPosition;
                        // The VK position proxy cases go to HandelsstuecklistenManager instead of
                        // the accessory helper, again one case per direction.
                        VKBelegPositionProxyBelegPositionToContainerPosition(garritixContextBelegPositionProxyBelegPositionToContainerPositionVk.Mandant, garritixContextBelegPositionProxyBelegPositionToContainerPositionVk.Beleg, garritixContextBelegPositionProxyBelegPositionToContainerPositionVk.Position, garritixContextBelegPositionProxyBelegPositionToContainerPositionVk.DataContainerPosition);
                        break;

                    case GarritixDefinitionManager.GarritixListId.VKBelegPositionProxyContainerPositionToBelegPosition:     // VK-Angebot, Auftrag, Lieferschein, Rechnung
                        var garritixContextBelegPositionProxyBelegPositionToContainerPositionVkRückwärts = context as GarritixContextBelegPositionProxyContainerPositionToBelegPosition;
                        VKBelegPositionProxyContainerPositionToBelegPosition(garritixContextBelegPositionProxyBelegPositionToContainerPositionVkRückwärts.Mandant, garritixContextBelegPositionProxyBelegPositionToContainerPositionVkRückwärts.Beleg, garritixContextBelegPositionProxyBelegPositionToContainerPositionVkRückwärts.Position, garritixContextBelegPositionProxyBelegPositionToContainerPositionVkRückwärts.DataContainerPosition);
                        break;

                    case GarritixDefinitionManager.GarritixListId.PelriroUebergabeVk:                                 // VK-Rechnung
                        var garritixContextBeforePelriroUebergabe = context as GarritixContextBeforePelriroUebergabe;
                        // The Rechnung object comes with the context and is passed along with the
                        // Beleg to the Fibu handler.
                        VKBelegBeforeFibuUebergabe(garritixContextBeforePelriroUebergabe.Mandant, garritixContextBeforePelriroUebergabe.Beleg, garritixContextBeforePelriroUebergabe.Rechnung);
                        break;
                }

                // Reached for every list id, including ones no case matches, so those are reported
                // as success without any action.
                return true;
            }
            catch (Exception exception)
            {
                // Exceptions rethrown by the handlers were already logged there, so they reach the
                // log twice. The host sees only the false result.
                TraceLog.LogException(exception);
                return false;
            }
        }

        /// <summary>
        /// Runs the delivery-date takeover for the position first and only then loads its accessory
        /// data. If the first step throws, the accessories are not loaded.
        /// </summary>
        private void BelegPositionLoadForTransform(Mandant mandant, BelegPosition belegPosition)
        {
            try
            {
                var belegManager = new BelegManager(mandant);
                belegManager.ProceedVorgangUebernahmeLiefertermin(belegPosition);

                EKBelegErfassungZubehoerHelper.EKBelegPositionLoadZubehoer(mandant, belegPosition);
            }
            catch (Exception ex)
            {
                // Logging here and rethrowing lets Entry turn the exception into a false result.
                // The same pattern appears in every handler below except
                // VKBelegBeforeFibuUebergabe.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Takes over the delivery date and then the foreign currency data, both relative to the
        /// source Beleg given by quellBelId. One BelegManager serves both steps, and a throw in the
        /// first step skips the second.
        /// </summary>
        private void BelegTransform(Mandant mandant, Beleg beleg, int quellBelId)
        {
            try
            {
                var belegManager = new BelegManager(mandant);
                belegManager.ProceedBelegUebernahmeLiefertermin(beleg, quellBelId);
                belegManager.ProceedBelegUebernahmeFremdWkz(beleg, quellBelId);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Applies the delivery-date, foreign-currency and surcharge takeover in that order, on one
        /// BelegManager. If an earlier step throws, the later ones do not run.
        /// </summary>
        private void VorgangTransform(Mandant mandant, Beleg beleg)
        {
            try
            {
                var belegManager = new BelegManager(mandant);
                belegManager.ProceedVorgangUebernahmeLiefertermin(beleg);
                belegManager.ProceedVorgangUebernahmeFremdWkz(beleg);

                belegManager.ProceedVorgangUebernahmeZuschlaege(beleg);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Only the surcharge takeover runs here, with quellBelId taken from the context's
        /// UrsprungBelegHandle.
        /// </summary>
        private void BelegProxyAfterTransform(Mandant mandant, Beleg beleg, int quellBelId)
        {
            try
            {
                var belegManager = new BelegManager(mandant);
                belegManager.ProceedBelegUebernahmeZuschlaege(beleg, quellBelId);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Handles an article being set on a position; all of the work is done by the accessory
        /// helper for that position.
        /// </summary>
        private void BelegPositionSetArtikel(Mandant mandant, BelegPosition belegPosition)
        {
            try
            {
                EKBelegErfassungZubehoerHelper.EKBelegPosSetArtikelZubehoer(mandant, belegPosition);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Works on one position of the Beleg and returns early when the GARRITIX parameter checked
        /// below requests it.
        /// </summary>
        private void BelegPositionRecalculate(Mandant mandant, Beleg beleg, BelegPosition belegPosition)
        {
            try
            {
                // A short GARRITIX parameter of -1 suppresses accessory handling during recalculation,
                // so code that recalculates positions itself can avoid triggering this again. Any
                // other value, or no parameter, continues.
                if (beleg.GarritixProperties.ExistParameter("ErwBelegZubehoerIgnoreRecalc"))
                    if (beleg.GarritixProperties.ShortValues["ErwBelegZubehoerIgnoreRecalc"].ToInt16() == -1)
                        return;
                // This manager is built for both the Beleg and the position. The managers in
                // BelegBeforeSave and BelegProxyServiceCall are built for the Beleg alone.
                var zubehoerManager = new ZubehoerManager(mandant, beleg, belegPosition);
                if (zubehoerManager.Validate())
                {
                    // Prepare and Execute run only when Validate returns true and
                    // ValidateBelegerfassung returns false; any other combination leaves the
                    // position untouched. Prepare is called before Execute on the same instance.
                    if (!zubehoerManager.ValidateBelegerfassung())
                    {
                        zubehoerManager.Prepare();
                        zubehoerManager.Execute();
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
        /// Loads accessory data for the whole Beleg through the helper when the Beleg load event
        /// fires.
        /// </summary>
        private void BelegLoad(Mandant mandant, Beleg beleg)
        {
            try
            {
                EKBelegErfassungZubehoerHelper.EKBelegLoadZubehoer(mandant, beleg);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Renumbers the Beleg's positions before the accessory save, so the save step runs after
        /// the renumbering. If Renumber throws, nothing is saved by the helper.
        /// </summary>
        private void BelegBeforeSave(Mandant mandant, Beleg beleg)
        {
            try
            {
                var zubehoerManager = new ZubehoerManager(mandant, beleg);
                zubehoerManager.Renumber();

                EKBelegErfassungZubehoerHelper.EKBelegSaveZubehoer(mandant, beleg);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Copying reloads accessory data on the target position with the same helper call as the
        /// second step of BelegPositionLoadForTransform, without the delivery-date step.
        /// </summary>
        private void BelegPositionCopyValues(Mandant mandant, BelegPosition belegPosition)
        {
            try
            {
                EKBelegErfassungZubehoerHelper.EKBelegPositionLoadZubehoer(mandant, belegPosition);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Cloning does exactly what copying does: it reloads accessory data on the target position
        /// only.
        /// </summary>
        private void BelegPositionClone(Mandant mandant, BelegPosition belegPosition)
        {
            try
            {
                EKBelegErfassungZubehoerHelper.EKBelegPositionLoadZubehoer(mandant, belegPosition);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Dispatches on the service call name; any name not listed below passes without action and
        /// without an error.
        /// </summary>
        private void BelegProxyServiceCall(Mandant mandant, Beleg beleg, string serviceCall)
        {
            try
            {
                switch (serviceCall)
                {
                    // The check-before-delete call and the delete call use two different helper
                    // methods on the same Beleg, EKBelegSetDeleteZubehoerPositionen here and
                    // EKBelegDeleteZubehoerPositionen below.
                    case "belnetorDeletePositionCheckBefore":
                        EKBelegErfassungZubehoerHelper.EKBelegSetDeleteZubehoerPositionen(mandant, beleg);
                        break;

                    case "belnetorLoescheZubehoerPositionen":
                        EKBelegErfassungZubehoerHelper.EKBelegDeleteZubehoerPositionen(mandant, beleg);
                        break;

                    // The form preparation and the Beleg preparation each build their own
                    // HandelsstuecklistenManager. Nothing from Prepare is carried to a later
                    // Execute through this class, apart from what the Beleg itself holds.
                    case "belnetorBelegPositionStuecklistePrepareForm":
                        var preHandelsstuecklistenManager = new HandelsstuecklistenManager(mandant);
                        preHandelsstuecklistenManager.Prepare(beleg);
                        break;

                    case "belnetorBelegPositionStuecklistePrepareBeleg":
                        var handelsstuecklistenManager = new HandelsstuecklistenManager(mandant);
                        handelsstuecklistenManager.Execute(beleg);
                        break;

                    // ResetZubehoerAktualisieren runs on a ZubehoerManager built for the Beleg
                    // alone, without a position.
                    case "belnetorZubehoerCheckSetAktualisieren":
                        var zubehoerManagerAct = new ZubehoerManager(mandant, beleg);
                        zubehoerManagerAct.ResetZubehoerAktualisieren();
                        break;

                    case "belnetorZubehoerAktualisieren":
                        break;
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Forwards the Beleg and its DataContainer to the accessory helper for the
        /// Beleg-to-container direction. It is reached from the BelegBelegProxyBelegToContainerVk
        /// list id.
        /// </summary>
        private void BelegProxyBelegToContainer(Mandant mandant, Beleg beleg, DataContainer dtoBeleg)
        {
            try
            {
                EKBelegErfassungZubehoerHelper.EKBelegProxyBelegToContainerZubehoer(mandant, beleg, dtoBeleg);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Container-to-Beleg counterpart of the method above, reached from the
        /// BelegBelegProxyContainerToBelegEk list id.
        /// </summary>
        private void BelegProxyContainerToBeleg(Mandant mandant, Beleg beleg, DataContainer dtoBeleg)
        {
            try
            {
                EKBelegErfassungZubehoerHelper.EKBelegProxyContainerToBelegZubehoer(mandant, beleg, dtoBeleg);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Forwards Mandant, Beleg, the position and its container position to the helper for the
        /// position-to-container direction.
        /// </summary>
        private void EKBelegPositionProxyBelegPositionToContainerPosition(Mandant mandant, Beleg beleg, BelegPosition belegPosition, DataContainer dtoPosition)
        {
            try
            {
                EKBelegErfassungZubehoerHelper.EKBelegPosProxyBelegPosToContainerPosZubehoer(mandant, beleg, belegPosition, dtoPosition);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Container-to-position counterpart of the method above, taking the same four arguments.
        /// </summary>
        private void EKBelegPositionProxyContainerPositionToBelegPosition(Mandant mandant, Beleg beleg, BelegPosition belegPosition, DataContainer dtoPosition)
        {
            try
            {
                EKBelegErfassungZubehoerHelper.EKBelegPosProxyContainerPosToBelegPosZubehoer(mandant, beleg, belegPosition, dtoPosition);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Calls a static HandelsstuecklistenManager method with just the position and its
        /// container position.
        /// </summary>
        private void VKBelegPositionProxyBelegPositionToContainerPosition(Mandant mandant, Beleg beleg, BelegPosition belegPosition, DataContainer dtoPosition)
        {
            try
            {
                HandelsstuecklistenManager.BelegPositionProxyBelegPositionToContainerPosition(belegPosition, dtoPosition);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Reverse direction of the method above, again with just the position and its container
        /// position.
        /// </summary>
        private void VKBelegPositionProxyContainerPositionToBelegPosition(Mandant mandant, Beleg beleg, BelegPosition belegPosition, DataContainer dtoPosition)
        {
            try
            {
                HandelsstuecklistenManager.BelegPositionProxyContainerPositionToBelegPosition(belegPosition, dtoPosition);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Has no try/catch of its own, so an exception goes straight to Entry. There it is logged
        /// once and yields false.
        /// </summary>
        private void VKBelegBeforeFibuUebergabe(Mandant mandant, Beleg beleg, Renlarex.OfficeLine.Pelriro.Buchungsautomat.Rechnung rechnung)
        {
            FibuUebergabeHelper.FibuUebergabeReplaceBuchungsdatumBuchungsperiode(mandant, beleg, rechnung);
        }
    }
}
