/*
 * Receives callbacks from the Renlarex OfficeLine proxy engines and forwards each one to a static
 * helper in RealTimeData.Helper or Helpers, passing the Mandant, Beleg, Position,
 * Lagerplatzbuchung, ChargenEintragTransfer or DataContainer members taken from the context
 * object. The only logic of its own is in LagerbuchungProxyEnable, which appends field names to
 * the context's comma-separated read-only, hidden and disabled lists. Every handler catches
 * exceptions and writes them to TraceLog. All of them rethrow except HandleBelegProxyAfterLoad and
 * HandleBelegProxyAfterSave, which swallow the exception, so the caller never sees a failure from
 * those two. The class holds no state, so the caller alone decides when and in what order the
 * handlers run.
 */
using System;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.GARRITIX
{
    public static class GarritixProxyHandler
    {
        /// <summary>
        /// Resolves the selected position once and passes that same object to whichever of the
        /// three helper methods matches the ServiceCall name; a name that matches no case falls
        /// through the switch, and only the lookup has run.
        /// </summary>
        public static void HandleBelegProxyServiceCall(Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegProxyServiceCall context)
        {
            try
            {
                // This lookup runs before the switch, so it happens on every service call, and an
                // exception it throws is logged and rethrown just like one from the helpers.
                var selectedBelegPosition = RealTimeData.Helper.ErfassungsHelper.GetSelectedBelegPosition(context.Beleg);

                // A C# string switch compares ordinally and case-sensitively, so the host must
                // send exactly these names for any case to run.
                switch (context.ServiceCall)
                {
                    case "belnetorVersandeinheitenValidateBelegPos":

                        RealTimeData.Helper.PalettenAbfErfassungsHelper.Validate(
                            context.Mandant,
                            context.Beleg,
                            selectedBelegPosition);

                        break;
                    case "belnetorVersandeinheitenPrepare":

                        RealTimeData.Helper.PalettenAbfErfassungsHelper.Prepare(
                            context.Mandant,
                            context.Beleg,
                            selectedBelegPosition);

                        break;
                    case "belnetorVersandeinheitenExecute":

                        RealTimeData.Helper.PalettenAbfErfassungsHelper.Execute(
                            context.Mandant,
                            context.Beleg,
                            selectedBelegPosition);
                        break;
                }
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                // A bare throw keeps the original stack trace and passes the failure on to the
                // caller after it has been logged.
                throw;
            }
        }

        /// <summary>
        /// Runs the helper's AfterLoad step for the loaded Beleg; unlike the service-call handler
        /// it does not rethrow, so a helper failure is only logged and the caller receives no
        /// exception.
        /// </summary>
        public static void HandleBelegProxyAfterLoad(Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegProxyAfterLoad context)
        {
            try
            {
                RealTimeData.Helper.PalettenAbfErfassungsHelper.AfterLoad(context.Mandant, context.Beleg);
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
            }
        }

        /// <summary>
        /// Follows the same pattern as the load hook, for the saved Beleg: failures are logged and
        /// swallowed; its context type comes from the BelegEngine namespace rather than
        /// BelegProxyEngine.
        /// </summary>
        public static void HandleBelegProxyAfterSave(Renlarex.OfficeLine.Wawi.BelegEngine.GarritixContextBelegProxyAfterSave context)
        {
            try
            {
                RealTimeData.Helper.PalettenAbfErfassungsHelper.AfterSave(context.Mandant, context.Beleg);
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
            }
        }

        #region Lagerbuchung

        /// <summary>
        /// Takes the Mandant and the booking directly instead of a context object and, unlike the
        /// document-level load hook, rethrows after logging.
        /// </summary>
        public static void LagerbuchungProxyAfterLoad(Renlarex.OfficeLine.Engine.Mandant mandant, Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung lagerbuchung)
        {
            try
            {
                RealTimeData.Helper.PalettenLagerErfassungsHelper.AfterLoad(
                    mandant,
                    lagerbuchung);
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Marks the two belnetorVersandeinheiten fields read-only for every booking, and also adds
        /// them to the hidden and disabled lists when
        /// Helpers.PalettenHelper.GetVersandeinheitenArtikel returns false for this booking.
        /// </summary>
        public static void LagerbuchungProxyEnable(Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine.GarritixContextLagerbuchungProxyEnable context)
        {
            try
            {
                // Appending a separator only when the list already has content keeps the result
                // free of a leading comma. For example, an empty list ends as
                // "belnetorVersandeinheitenPosFlatItems,belnetorVersandeinheitenSerialisiert".
                if (!string.IsNullOrWhiteSpace(context.ReadOnlyFieldList))
                    context.ReadOnlyFieldList += ",";
                context.ReadOnlyFieldList += "belnetorVersandeinheitenPosFlatItems";
                // This comma needs no check because the previous line has just made the list
                // non-empty.
                context.ReadOnlyFieldList += ",belnetorVersandeinheitenSerialisiert";

                // The helper's result is tested as a bool; a true result leaves both fields out of
                // the hidden and disabled lists, though they stay read-only from the lines above.
                var versandeinheitenArtikel = Helpers.PalettenHelper.GetVersandeinheitenArtikel(
                                                context.Mandant,
                                                context.Lagerplatzbuchung);
                if (!versandeinheitenArtikel)
                {
                    // The same separator rule applies to each list, and a whitespace-only list
                    // counts as empty: for a HiddenFieldList of " ", no comma is added and the
                    // result is "
                    // belnetorVersandeinheitenPosFlatItems,belnetorVersandeinheitenSerialisiert".
                    if (!string.IsNullOrWhiteSpace(context.HiddenFieldList))
                        context.HiddenFieldList += ",";
                    context.HiddenFieldList += "belnetorVersandeinheitenPosFlatItems";
                    context.HiddenFieldList += ",belnetorVersandeinheitenSerialisiert";

                    if (!string.IsNullOrWhiteSpace(context.DisabledFieldList))
                        context.DisabledFieldList += ",";
                    context.DisabledFieldList += "belnetorVersandeinheitenPosFlatItems";
                    context.DisabledFieldList += ",belnetorVersandeinheitenSerialisiert";
                }
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Übertragung der Belegdaten aus dem DataContainer in die Lagerbuchungsklasse
        /// DatenContextType.Input, INSERT
        /// </summary>
        /// <param name="context"></param>
        public static void LagerbuchungProxyDataContainerToLagerbuchung(Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine.GarritixContextLagerbuchungProxyContainerToLagerbuchung context)
        {
            try
            {
                // Both booking mappings pass the booking first and the container second, so only
                // the helper method name decides which way the data is copied.
                RealTimeData.Helper.PalettenLagerErfassungsHelper.DataContainerToLagerbuchung(
                    context.Lagerplatzbuchung,
                    context.DataContainer);
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Übertragung der Lagerbuchungsdaten aus der Lagerbuchungsklasse in den Datencontainer
        /// DatenContextType.Output, SELECT
        /// </summary>
        /// <param name="context"></param>
        public static void LagerbuchungProxyLagerbuchungToDataContainer(Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine.GarritixContextLagerbuchungProxyLagerbuchungToContainer context)
        {
            try
            {
                RealTimeData.Helper.PalettenLagerErfassungsHelper.LagerbuchungToDataContainer(
                    context.Lagerplatzbuchung,
                    context.DataContainer);

            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Charge-level counterpart of the container-to-booking mapping: it passes the context's
        /// ChargenEintragTransfer instead of the whole Lagerplatzbuchung, so the helper receives
        /// only that charge entry and the container.
        /// </summary>
        public static void LagerbuchungProxyContainerChargeToLagerbuchungCharge(Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine.GarritixContextLagerbuchungProxyContainerChargeToLagerbuchungCharge context)
        {
            try
            {
                belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper.PalettenLagerErfassungsHelper.DataContainerChargeToLagerbuchungCharge(
                    context.ChargenEintragTransfer,
                    context.DataContainer);

            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Works in the opposite direction to the previous handler, filling the container from the
        /// ChargenEintragTransfer, again with the entry first and the container second.
        /// </summary>
        public static void LagerbuchungProxyLagerbuchungChargeToDataContainerCharge(Renlarex.OfficeLine.Wawi.LagerbewegungProxyEngine.GarritixContextLagerbuchungProxyLagerbuchungChargeToContainerCharge context)
        {
            try
            {
                RealTimeData.Helper.PalettenLagerErfassungsHelper.LagerbuchungChargeToDataContainerCharge(
                    context.ChargenEintragTransfer,
                    context.DataContainer);

            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        #endregion

        /// <summary>
        /// Übertragung der Felder BelnetorVersandeinheitenVersandeinheit und BelnetorVersandeinheitenAnzahl
        /// vom DataContainer in die Positionsklasse
        /// DatenContextType.Input, UPDATE VON POSITIONEN
        /// </summary>
        /// <param name="context"></param>
        public static void ContainerPositionToBelegPosition(Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegPositionProxyContainerPositionToBelegPosition context)
        {
            // Unlike the stock-booking mappings, the position mappings also pass the Mandant, and
            // they work on a single Position and its DataContainerPosition rather than on the
            // whole Beleg.
            try
            {
                RealTimeData.Helper.PalettenAbfErfassungsHelper.ContainerPositionToBelegPosition(
                    context.Mandant,
                    context.Position,
                    context.DataContainerPosition);
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Übertragung der Felder BelnetorVersandeinheitenVersandeinheit und BelnetorVersandeinheitenAnzahl
        /// vom der Positionsklasse in den DataContainer
        /// DatenContextType.Output, SELECT VON POSITIONEN
        /// </summary>
        /// <param name="context"></param>
        public static void BelegPositionToContainerPosition(Renlarex.OfficeLine.Wawi.BelegProxyEngine.GarritixContextBelegPositionProxyBelegPositionToContainerPosition context)
        {
            // Takes the same three arguments in the same order as
            // ContainerPositionToBelegPosition, and likewise logs and rethrows any failure.
            try
            {
                RealTimeData.Helper.PalettenAbfErfassungsHelper.BelegPositionToContainerPosition(
                    context.Mandant,
                    context.Position,
                    context.DataContainerPosition);
            }
            catch (Exception ex)
            {
                Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }
    }
}
