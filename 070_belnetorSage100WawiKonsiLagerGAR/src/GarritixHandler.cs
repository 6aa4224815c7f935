/*
 * Hooks the consignment-stock bookings into the host's sales and purchase document events. Entry
 * picks a path by the event's list id and, for events that carry a document or a position, hands
 * that object to ExecuteKonsiLagerGarritix. Both overloads of that method lead to
 * ExecuteKonsiLagerGarritixIntern. It skips parked documents and documents without a consignment
 * bin, then runs an engine from KonsiBuildFactory through Prepare and Execute. Engine errors are
 * copied into the document's own error list. Exceptions that reach Entry are reported through an
 * "Errors" parameter when the context carries one, and are rethrown otherwise.
 */
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using belnetor.Sage100.Wawi.KonsiLager.GarritixHandler;
using static belnetor.Sage100.Integration.Logging.TraceLog;
using static Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager;
using static belnetor.Sage100.Wawi.KonsiLager.Helper.KonsiLagerFunctions;
using Renlarex.OfficeLine.Wawi.Services;

namespace belnetor.Sage100.Wawi.KonsiLager.GARRITIX
{
    public class GarritixHandler : IGarritixCallback
    {
        /// <summary>
        /// The return value is the handler's answer to the host: true lets processing continue and
        /// false reports failure. Unknown list ids and contexts of an unexpected type both give
        /// false.
        /// </summary>
        public bool Entry(IGarritixContext context)
        {
            // Both casts are kept outside the try block so the catch block can still read the
            // "Errors" parameter from whichever engine context type the call came in with.
            GarritixContextEngine garritixContext = null;
            GarritixContextEngine2 garritixContext2 = null;
            try
            {
                // An `as` cast gives null instead of throwing when the context is not that type,
                // so at most one of these two variables matters in the catch block.
                garritixContext = context as GarritixContextEngine;
                garritixContext2 = context as GarritixContextEngine2;
                Logger.Verbose($"{nameof(GarritixHandler)}::{System.Reflection.MethodBase.GetCurrentMethod().Name} gestartet. (ListId/Listname: '{context.ListId}' / '{context.Listname}')");

                switch (context.ListId)
                {
                    // List events need no consignment work, so they are only acknowledged.
                    case GarritixListId.VkLV:
                    case GarritixListId.EkLV:
                        {
                            return true;
                        }
                    // Before an article is set, a position context is expected, and the position's
                    // parent document is what gets checked.
                    case GarritixListId.VkBelegPositionBeforeSetArtikel:
                    case GarritixListId.EkBelegPositionBeforeSetArtikel:
                        {
                            if (context is GarritixContextBelegPosition garritixContextVkBelegPosition)
                                return ExecuteKonsiLagerGarritix(garritixContextVkBelegPosition, garritixContextVkBelegPosition.Mandant, garritixContextVkBelegPosition.BelegPosition, false);

                            return false;
                        }
                    
                    // After a save, the engine runs with no parked or consignment-bin check,
                    // because the Intern switch does not list these ids.
                    case GarritixListId.VkBelegAfterSave:
                    case GarritixListId.EkBelegAfterSave:
                        {
                            if (context is GarritixContextBeleg garritixContextVkBeleg)
                                return ExecuteKonsiLagerGarritix(garritixContextVkBeleg, garritixContextVkBeleg.Mandant, garritixContextVkBeleg.Beleg, false);

                            return false;
                        }
                    // Order saves also arrive as a position context, not as a document context.
                    case GarritixListId.VkBestellungAfterSave:
                    case GarritixListId.EkBestellungAfterSave:
                        {
                            if (context is GarritixContextBelegPosition garritixContextEkBelegPosition)
                                return ExecuteKonsiLagerGarritix(garritixContextEkBelegPosition, garritixContextEkBelegPosition.Mandant, garritixContextEkBelegPosition.BelegPosition, false);

                            return false;
                        }
                    // This is the only case that passes true for garritixSupportsCancel, so the
                    // engine's Cancel flag can veto the save. On false, DoNotSave is set, so the
                    // host does not save the document.
                    case GarritixListId.VkBelegSaveConfirmation:
                    case GarritixListId.EkBelegSaveConfirmation:
                        {
                            if (context is GarritixContextBelegBeforeSave garritixContextVkBelegBeforeSave)
                            {
                                Boolean result = ExecuteKonsiLagerGarritix(garritixContextVkBelegBeforeSave, garritixContextVkBelegBeforeSave.Mandant, garritixContextVkBelegBeforeSave.Beleg, true);
                                if (!result)
                                    garritixContextVkBelegBeforeSave.DoNotSave = true;

                                return result;
                            }

                            return false;
                        }
                    case GarritixListId.VkBelegAfterPreSave:
                    case GarritixListId.EkBelegAfterPreSave:
                        {
                            if (context is GarritixContextBeleg garritixContextVkBelegAfterPreSave)
                                return ExecuteKonsiLagerGarritix(garritixContextVkBelegAfterPreSave, garritixContextVkBelegAfterPreSave.Mandant, garritixContextVkBelegAfterPreSave.Beleg, false);

                            return false;
                        }
                    // The transform and set-article events are acknowledged with true and do no
                    // work here.
                    case GarritixListId.LVBelegAfterTransform:
                    case GarritixListId.LVBankAccountAfterTransform:
                        {
                            return true;
                        }
                    case GarritixListId.VkBelegPositionSetArtikel:
                    case GarritixListId.EkBelegPositionSetArtikel:
                        {
                            return true;
                        }
                    // Any list id not listed above falls through to false.
                    default:
                        return false;
                }
                
            }
            catch (Exception ex)
            {
                // ArgumentNullException from the overloads below also lands here, for example when
                // a position has no parent document.
                var message = $"{nameof(GarritixHandler)}::{System.Reflection.MethodBase.GetCurrentMethod().Name} (ListId/Listname: '{context.ListId}' / '{context.Listname}'): {ex.Message}";
                Logger.Error(message);

                ApplicationStateInfo errors = null;

                // The "Errors" entry must both exist and be non-null. The first engine context
                // type is tried before the second.
                if (garritixContext != null && garritixContext.ParameterBag.ExistParameter("Errors") && garritixContext.ParameterBag.ObjectValues["Errors"] != null)
                {
                    errors = (ApplicationStateInfo)garritixContext.ParameterBag.ObjectValues["Errors"];
                }
                else if (garritixContext2 != null && garritixContext2.ParameterBag.ExistParameter("Errors") && garritixContext2.ParameterBag.ObjectValues["Errors"] != null)
                {
                    errors = (ApplicationStateInfo)garritixContext2.ParameterBag.ObjectValues["Errors"];
                }

                if (errors != null)
                {
                    // In debug mode the stack trace is added to the message shown in the
                    // application. Otherwise only the exception message is shown.
                    string messageToApp = Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode ? $"Message: {ex.Message} | StackTrace: {ex.StackTrace}" : ex.Message;

                    errors.AppendError(25020, messageToApp);
                    // When an error collection is found, the exception is turned into a false
                    // result instead of propagating.
                    return false;
                }

                // A bare `throw` rethrows with the original stack trace when no error collection
                // is available.
                throw;
            }
        }


        /// <summary>
        /// The overloads for a whole document and for a single position meet in
        /// ExecuteKonsiLagerGarritixIntern. The position overload passes its parent document, so a
        /// position with no parent fails the null check there.
        /// </summary>
        private static bool ExecuteKonsiLagerGarritix(IGarritixContext garritixContext, Mandant man, Beleg beleg, Boolean garritixSupportsCancel)
        {
            if (man == null) throw new ArgumentNullException(nameof(man));
            if (beleg == null) throw new ArgumentNullException(nameof(beleg));

            return ExecuteKonsiLagerGarritixIntern(garritixContext, man, beleg, null, garritixSupportsCancel);
        }

        private static bool ExecuteKonsiLagerGarritix(IGarritixContext garritixContext, Mandant man, BelegPosition belegPosition, Boolean garritixSupportsCancel)
        {
            if (man == null) throw new ArgumentNullException(nameof(man));
            if (belegPosition == null) throw new ArgumentNullException(nameof(belegPosition));

            return ExecuteKonsiLagerGarritixIntern(garritixContext, man, belegPosition.Parent, belegPosition, garritixSupportsCancel);
        }

        /// <summary>
        /// Exceptions in the null checks and the pre-checks propagate to Entry. Only the engine
        /// phase below has its own catch block.
        /// </summary>
        private static bool ExecuteKonsiLagerGarritixIntern(IGarritixContext garritixContext, Mandant man, Beleg beleg, BelegPosition belegPosition, Boolean garritixSupportsCancel)
        {
            if (man == null) throw new ArgumentNullException(nameof(Mandant));
            if (beleg == null) throw new ArgumentNullException(nameof(Beleg));

            // Only the listed ids get the parked and consignment-bin checks. Other ids, such as
            // AfterSave and order AfterSave, go straight to building the engine.
            switch (garritixContext.ListId)
            {
                // SaveConfirmation-, AfterPreSave- und PositionBeforeSetArtikel-GARRITIX Callbacks. Prüfung, ob eine Konsi-Abbuchung notwendig ist.
                case GarritixListId.VkBelegSaveConfirmation:
                case GarritixListId.VkBelegAfterPreSave:
                case GarritixListId.EkBelegSaveConfirmation:
                case GarritixListId.EkBelegAfterPreSave:
                case GarritixListId.VkBelegPositionBeforeSetArtikel:
                case GarritixListId.EkBelegPositionBeforeSetArtikel:
                {
                    // Bei geparkten Belegen nicht buchen
                    if (beleg.Speichermode == Renlarex.OfficeLine.Wawi.Tools.BelegSpeicherstatus.SpeichermodusGeparkt)
                    {
                        Logger.Information("Dem Beleg ist geparkt. Keine Durchführung von Konsi-Buchungen.");
                        // Returning true lets the host go on without any consignment booking.
                        return true;
                    }

                    // Without a consignment bin for this document there is nothing to book, so the
                    // method also returns true.
                    bool existsKonsiLagerPlatzForBeleg = HatBelegKonsilagerplatz(man, beleg);

                    if (!existsKonsiLagerPlatzForBeleg)
                    {
                        Logger.Information("Dem Beleg ist kein Konsi-Lagerplatz zu Adresse, Belegart und Lieferbedingung zugeordnet.");
                        return true;
                    }

                    break;
                }
            }

            // The `using` declaration disposes the engine at the end of the method, after the
            // finally block below has read its errors.
            using var konsiGarritixHandlerEngine = KonsiBuildFactory.GetBuildEngine(man, garritixContext, beleg, belegPosition, null, true, garritixSupportsCancel);

            try
                    {
                        // Prepare must run before Execute. When cancellation is supported, Cancel
                        // is checked after each step, so a cancel raised in Prepare stops Execute
                        // from running.
                        konsiGarritixHandlerEngine.Prepare();

                        if (garritixSupportsCancel && konsiGarritixHandlerEngine.Cancel)
                            return false;

                        konsiGarritixHandlerEngine.Execute();

                        if (garritixSupportsCancel && konsiGarritixHandlerEngine.Cancel)
                            return false;



                        // When cancellation is not supported, Cancel can still turn the result
                        // false.
                        return !konsiGarritixHandlerEngine.Cancel;
                    }
                    catch (Exception ex)
                    {
                        ex.LogException();
                        // The exception goes into the document's errors. Cancel is forced to true
                        // only when the event supports cancelling, and false is returned either
                        // way.
                        beleg.Errors.AppendException(ex);
                        if (garritixSupportsCancel && konsiGarritixHandlerEngine != null && !konsiGarritixHandlerEngine.Cancel)
                            konsiGarritixHandlerEngine.Cancel = true;

                        return false;
                    }
                    finally
                    {

                        // The finally block runs on every exit, including the early returns above.
                        if (konsiGarritixHandlerEngine != null && konsiGarritixHandlerEngine.Errors.Count > 0)
                        {
                            string konsiGarritixHandlerEngineErrorsSummary = konsiGarritixHandlerEngine.Errors.GetDescriptionSummary();
                            // The log level depends on NumberOfErrors. For example, an engine list
                            // holding only two warnings logs at warning level.
                            if (konsiGarritixHandlerEngine.Errors.NumberOfErrors > 0)
                                Logger.Error(konsiGarritixHandlerEngineErrorsSummary);
                            else
                                Logger.Warning(konsiGarritixHandlerEngineErrorsSummary);

                            // The substring check on the summaries keeps the same messages from
                            // being added twice. Items that are copied all get critical severity,
                            // even if they were warnings in the engine.
                            if (!beleg.Errors.GetDescriptionSummary().Contains(konsiGarritixHandlerEngine.Errors.GetDescriptionSummary()))
                            {
                                foreach (ApplicationStateInfoItem interestingErrorItem in konsiGarritixHandlerEngine.Errors)
                                    beleg.Errors.Add(new ApplicationStateInfoItem(interestingErrorItem.Number,
                                        interestingErrorItem.Description,
                                        interestingErrorItem.Source,
                                        ApplicationStateSeverity.ApplicationStateSeverityCritical));
                            }
                        }
                    }
        }
    }
}
