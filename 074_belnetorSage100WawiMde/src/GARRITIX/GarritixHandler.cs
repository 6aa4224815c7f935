/*
 * Receives host callbacks and routes each one by its list id to a handler for mandant opening,
 * document saving or inventory events. Each handler logs its own errors and reports them back to
 * the host: for example, a save is stopped with DoNotSave, a transfer with Cancel, or the error is
 * only logged. The handlers for deleting, checking and transferring an inventory each build an
 * InventurManager over the history table for the count list in the context. The manager is created
 * fresh per call, so handlers share no state.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Extensions;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Mde.Helpers;
using belnetor.Sage100.Wawi.Mde.Inventur;
using belnetor.Sage100.Integration.Lager.Inventur;
using InventurManager = belnetor.Sage100.Wawi.Mde.Inventur.InventurManager;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Inventur;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;
using static Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager;

namespace belnetor.Sage100.Wawi.Mde.GARRITIX
{
    /// <summary>
    /// This call back is called by Office Line at designated places within the application.
    /// It's needed to register this call back with <see cref="GarritixCallbackHostEngine.RegisterCallback"/> in an application provided extension.
    /// </summary>
    public class GarritixHandler : IGarritixCallback
    {
        /// <summary>
        /// Returns false only when a handler rejects a save, an inventory transfer or a history
        /// insert, after the matching stop flag has been set on the context. List ids without a
        /// case fall through to the final return true.
        /// </summary>
        public bool Entry(IGarritixContext context)
        {
            try
            {
                switch (context.ListId)
                {
                    case (GarritixListId)393: // GarritixListId.AfterOpenMandant
                        // Any error while encrypting the MDE user is logged and swallowed. The
                        // method still returns true, so opening the mandant goes on.
                        try
                        {
                            var garritix = context as GARRITIXContextAfterOpenMandant;
                            Helpers.SecurityHelper.EncryptMdeUser(garritix.Mandant);
                        }
                        catch (Exception ex)
                        {
                            TraceLog.LogException(ex);
                        }
                        return true;

                    case (GarritixListId)15: // GarritixContextBelegBeforeSave
                    case (GarritixListId)63: // GarritixContextBelegBeforeSave
                        // If the context is not a GarritixContextBelegBeforeSave, ctxBeleg is null and
                        // the exception reaches the outer catch.
                        var ctxBeleg = context as GarritixContextBelegBeforeSave; 

                        if (!BelegBeforeSave(ctxBeleg))
                        {
                            // Setting DoNotSave is what actually stops the save; the false return
                            // value alone does not.
                            ctxBeleg.DoNotSave = true;
                            return false;
                        }

                        break;

                    case (GarritixListId)266: // GarritixContextAfterInventurDelete
                        var ctxInventurAfterDelete = context as GarritixContextAfterInventurDelete;

                        // The handler swallows its own errors, so deleting the inventory is never
                        // blocked by a failure in the MDE cleanup.
                        InventurAfterDelete(ctxInventurAfterDelete);
                        break;

                    case (GarritixListId)140: // GarritixContextBeforeInventurUebernahme
                        var ctxInvBeforeUebernahme = context as GarritixContextBeforeInventurUebernahme;

                        if (!InventurBeforeUebernahme(ctxInvBeforeUebernahme))
                        {
                            // Cancel stops the transfer, and the reason has already been added to
                            // the inventory's Errors inside the handler.
                            ctxInvBeforeUebernahme.Cancel = true;
                            return false;
                        }

                        break;

                    case (GarritixListId)141: // GarritixContextAfterInventurUebernahme
                        var ctxInventurAfterUebernahme = context as GarritixContextAfterInventurUebernahme;

                        InventurAfterUebernahme(ctxInventurAfterUebernahme);
                        break;

                    case (GarritixListId)500: // GarritixContextWawiInventurHistorieAfterInsert
                        var ctxInvAfterHistorieInsert = context as GarritixContextWawiInventurHistorieAfterInsert;
                        // ZaehllistenId is converted with ConversionHelper.ToInt32 here, while the
                        // other inventory contexts pass ZaehlisteId directly.
                        if (!InventurAfterHistorieInsert(ctxInvAfterHistorieInsert))
                        {
                            ctxInvAfterHistorieInsert.Cancel = true;
                            return false;
                        }
                        break;
                }

                return true;
            }
            catch (Exception ex)
            {
                // Exceptions that reach this catch are logged and then rethrown to the host. One
                // example is a cast that yields null because the context type does not match its
                // list id.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Returns false without touching the document when it already carries errors, so
        /// SetSpedition runs only on a document that is free of errors so far.
        /// </summary>
        private static bool BelegBeforeSave(GarritixContextBelegBeforeSave ctxBelegBeforeSave)
        {
            if (ctxBelegBeforeSave.Beleg.Errors.NumberOfErrors > 0)
                return false;

            try
            {
                AbfBelegHelper.SetSpedition(ctxBelegBeforeSave.Mandant, ctxBelegBeforeSave.Beleg);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // The exception is stored in the document's own error list so the host can report
                // why the save was stopped.
                ctxBelegBeforeSave.Beleg.Errors.AppendException(ex);
                return false;
            }

            return true;
        }

        private static void InventurAfterDelete(GarritixContextAfterInventurDelete ctxInventurAfterDelete)
        {
            try
            {
                var im = new InventurManager(ctxInventurAfterDelete.Mandant, ctxInventurAfterDelete.ZaehlisteId, InventurTableMode.Historie);
                im.DeleteMdeInventurData();
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
        }

        private static bool InventurBeforeUebernahme(GarritixContextBeforeInventurUebernahme ctxInvBeforeUebernahme)
        {
            try
            {
                var im = new InventurManager(ctxInvBeforeUebernahme.Mandant, ctxInvBeforeUebernahme.ZaehlisteId, InventurTableMode.Historie);

                // A failed validation is turned into an OfficeLineException with code 25020. The
                // same catch below then logs it and adds it to the inventory's errors, just like
                // any other failure.
                if (!im.ValidateInventurUebernahme())
                    throw new Renlarex.OfficeLine.Shared.OfficeLineException(25020, "Zu dieser Inventur existieren unverarbeitete MDE-Belege.");
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                ctxInvBeforeUebernahme.Inventur.Errors.AddException(ex, false);
                return false;
            }

            return true;
        }

        private static void InventurAfterUebernahme(GarritixContextAfterInventurUebernahme ctxInventurAfterUebernahme)
        {
            try
            {
                var im = new InventurManager(ctxInventurAfterUebernahme.Mandant, ctxInventurAfterUebernahme.ZaehlisteId, InventurTableMode.Historie);

                // MDE inventory data is kept only when the user field USER_MDEInventurmethode
                // converts to 1. If InventurItem is null, the null-conditional passes null to the
                // conversion.
                if (ConversionHelper.ToInt16(im.InventurItem?.UserDefinedFields["USER_MDEInventurmethode"].Value) != 1)
                    im.DeleteMdeInventurData();
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
            }
        }

        private static bool InventurAfterHistorieInsert(GarritixContextWawiInventurHistorieAfterInsert ctxInvAfterHistorieInsert)
        {
            try
            {
                var im = new InventurManager(ctxInvAfterHistorieInsert.Mandant, ConversionHelper.ToInt32(ctxInvAfterHistorieInsert.ZaehllistenId), InventurTableMode.Historie);

                im.RefreshDataAfterHistorieInsert();
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // Any failure while refreshing is logged and reported as false, so Entry sets
                // Cancel on the context.
                return false;
            }

            return true;
        }
    }
}
