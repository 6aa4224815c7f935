/*
 * Dispatches host callbacks by list id to the label-printing logic. Proxy hooks for document entry
 * and production orders move label data between a document's GARRITIX properties and a data
 * container. Service calls build or group label positions, and saved warehouse-bin bookings and
 * production feedback trigger label printing directly. Each handler creates its own
 * GarritixProxyHandlerAbf, GarritixProxyHandlerPps or EtikettenDruckManager per call, so this
 * class keeps no state between callbacks; data is shared only through the property bag of the
 * document or booking. Handlers rethrow their exceptions, and Entry logs them and reports them as
 * false.
 */
using System;
using Renlarex.OfficeLine.Shared.Customizing;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using belnetor.Sage100.RealTimeData;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Pps.RealTimeData;
using Renlarex.OfficeLine.Data.Entities.Main;
using belnetor.Sage100.RealTimeData.Helper;
using Renlarex.Core.Tools;
using belnetor.Sage100.Wawi.Etikettierung.Helper;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using GarritixContextParameterBag = Renlarex.OfficeLine.Pps.RueckmeldungEngine.GarritixContextParameterBag;
using belnetor.Sage100.Integration.Pps;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using belnetor.Sage100.Wawi.Etikettierung.BusinessLogic;
using belnetor.Sage100.Wawi.Etikettierung.Entities;


namespace belnetor.Sage100.Wawi.Etikettierung.GARRITIX
{
    #region GARRITIX

    /// <summary>
    /// Entry point for all GARRITIX callbacks of this plugin. Returning false tells the caller the list
    /// id was not handled or that handling failed; true means a handler ran without throwing.
    /// </summary>
    public class GarritixHandler : IGarritixCallback
    {
        /// <summary>
        /// Chooses a handler by list id and calls it; the handler's own bool result is never read
        /// here.
        /// </summary>
        public bool Entry(IGarritixContext context)
        {
            try
            {
                // The list id selects the hook. Each case casts the context to the matching GARRITIX
                // context type, so an id must only be mapped to the handler whose context class
                // the host passes for it.
                switch ((int)context.ListId)
                {

                    #region Belegerfassung ABF
                    // The two ids of each pair are routed to the same handler.
                    case 226:
                    case 227:
                        HandleBelegProxyBelegToContainer((GarritixContextBelegProxyBelegToContainer)context);
                        break;                    
                    case 224:
                    case 225:
                        HandleBelegProxyContainerToBeleg((GarritixContextBelegProxyContainerToBeleg)context);
                        break;
                    case 186:
                    case 187:
                        HandleBelegProxyServiceCall((GarritixContextBelegProxyServiceCall)context);
                        break;
                    #endregion Belegerfassung ABF

                    #region LP-Buchung
                    case 109:
                        HandleLagerplatzBuchungSave((GarritixContextLagerbuchung)context);
                        break;
                    #endregion LP-Buchung

                    #region Rückmeldung
                    case 99:
                        HandleRueckmeldungAfterSave((GarritixContextParameterBag)context);
                        break;
                    #endregion Rückmeldung

                    #region Fertigungsauftragsbeleg
                    case 388:
                        HandleFertigungsauftragProxyBelegToContainer((GarritixContextFertigungsbelegProxyFaBelegToContainer)context);
                        break;
                    case 390:
                        HandleFertigungsauftragProxyContainerToFaBeleg((GarritixContextFertigungsbelegProxyContainerToFaBeleg)context);
                        break;
                    case 384:
                        HandleFertigungsauftragProxyServiceCall((GarritixContextFertigungsbelegHandlerDataServiceCall)context);
                        break;
                    #endregion Fertigungsauftragsbeleg

                    default:
                        return false;
                }
                // Reached for every mapped id that did not throw, so a handler that returned
                // false, for example because nothing was printed, still yields true.
                return true;
            }
            catch (Exception ex)
            {
                // Every handler rethrows, so exceptions end here; they are logged and turned into
                // false instead of reaching the host.
                TraceLog.LogException(ex);
                return false;
            }
        }

        #region Belegerfassung ABF
        /// <summary>
        /// Fills the data container from the document's GARRITIX properties through a new
        /// GarritixProxyHandlerAbf; a null context yields false without touching the container.
        /// </summary>
        private bool HandleBelegProxyBelegToContainer(GarritixContextBelegProxyBelegToContainer context)
        {
            try
            {
                if (context == null)
                    return false;

                GarritixProxyHandlerAbf handler = new GarritixProxyHandlerAbf();
                handler.BelegProxyBelegToContainer(context.Beleg, context.DataContainer);

                return true;
            }
            catch (Exception ex)
            {
                // Exception pseitig behandeln
                throw ex;
            }
        }

        /// <summary>
        /// Reverse direction of the previous handler: writes the container's label fields back into
        /// the document's GARRITIX properties.
        /// </summary>
        private bool HandleBelegProxyContainerToBeleg(GarritixContextBelegProxyContainerToBeleg context)
        {
            try
            {
                if (context == null)
                    return false;

                GarritixProxyHandlerAbf handler = new GarritixProxyHandlerAbf();
                handler.BelegProxyContainerToBeleg(context.Beleg, context.DataContainer);
                return true;
            }
            catch (Exception ex)
            {
                // Exception pseitig behandeln
                throw ex;
            }
        }

        /// <summary>
        /// Runs the label service call named in the context against the document; a null context
        /// yields false.
        /// </summary>
        private bool HandleBelegProxyServiceCall(GarritixContextBelegProxyServiceCall context)
        {
            try
            {
                if (context == null)
                    return false;

                // The PrintPrepare call and any name not listed do nothing and still return true.
                switch (context.ServiceCall)
                {
                    // Builds the label positions for the document and stores them in its GARRITIX
                    // properties, where the container mapping picks them up.
                    case ("belnetorBelegerfassungEtikettendruckPrepareForm"):
                        GarritixProxyHandlerAbf.Prepare(context.Mandant, context.Beleg);
                        break;
                    case ("belnetorBelegerfassungEtikettendruckGroupConfigItems"):
                        // Sums label counts per report and printer into the config list; it needs
                        // the positions written by the PrepareForm call and otherwise returns
                        // without change.
                        GarritixProxyHandlerAbf.GroupConfigItems(context.Mandant, context.Beleg);
                        break;
                    case ("belnetorBelegerfassungEtikettendruckPrintPrepare"):
                        break;
                }
                return true;
            }
            catch (Exception ex)
            {
                // Exception pseitig behandeln
                throw ex;
            }
        }
        #endregion

        /// <summary>
        /// Prints labels for a saved warehouse-bin booking only when its movement type has
        /// USER_MitEtikettierung set; otherwise it returns true without printing. The print result
        /// is the return value.
        /// </summary>
        private bool HandleLagerplatzBuchungSave(GarritixContextLagerbuchung context)
        {
            try
            {
                Renlarex.OfficeLine.Engine.Mandant mandant = context.Mandant;
                LagerplatzBuchung lagerplatzBuchung = context.LagerplatzBuchung;
                // The flag lives on the movement type, so the booking's Bewegungsart is resolved
                // through the client's entity collection first.
                var bewegungsart = mandant.MainDevice.Entities.Lagerbewegungsarten.GetItem(lagerplatzBuchung.Lagerbewegungsart.Bewegungsart);
                if (!ConversionHelper.ToBoolean(bewegungsart.UserDefinedFields["USER_MitEtikettierung"].Value))
                    return true;
                
                bool hasPrinted = false;
                EtikettModes mode = EtikettModes.Lagerplatbuchung;
                string benutzerName = context.Mandant.Benutzer.Name;

                // A LagerJob attached to the booking replaces the logged-in user with its
                // Benutzer; a null job leaves the name null.
                if (lagerplatzBuchung.GarritixProperties.ExistParameter("belnetorLagerJob"))
                {
                    LagerJob lagerjob = (LagerJob)lagerplatzBuchung.GarritixProperties.ObjectValues["belnetorLagerJob"];
                    benutzerName = lagerjob?.Benutzer;
                }
                // Prepare must run before Print so that the manager holds the label items built
                // from this booking.
                EtikettenDruckManager etikettenDruckManager = new EtikettenDruckManager(mandant, benutzerName, mode, false);
                etikettenDruckManager.Prepare(mandant, lagerplatzBuchung);
                hasPrinted = etikettenDruckManager.Print(0, 0, false);

                return hasPrinted;
            }
            catch (Exception ex)
            {
                // Exception pseitig behandeln
                throw ex;
            }
        }

        /// <summary>
        /// Prints labels after a production feedback is saved only when client option 250200328 is
        /// enabled and the feedback type is 6; every other case returns true without printing.
        /// </summary>
        private bool HandleRueckmeldungAfterSave(GarritixContextParameterBag context)
        {
            try
            {
                Renlarex.OfficeLine.Engine.Mandant mandant = context.Mandant;
                // The feedback object comes from the bag's Rueckmeldung entry, and the production
                // order is loaded before the option checks, so that load also happens when nothing
                // is printed.
                Rueckmeldung rueckmeldung = (Rueckmeldung)context.Bag.ObjectValues["Rueckmeldung"];
                Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg beleg = FertigungsAuftragProvider.Get(mandant, rueckmeldung.BelegHandle);

                #region Etikett drucken, falls Option Abmeldung aktiviert
                if (!ConversionHelper.ToBoolean(mandant.PropertyManager.GetValue(250200328)))
                    return true;
                if ((int)rueckmeldung.RueckmeldungTyp != 6)
                    return true;
                bool hasPrinted = false;
                EtikettModes mode = EtikettModes.FaBelegAbmeldung;
                string benutzerName = mandant.Benutzer.Name;
                // The user who created the feedback is preferred; a null, empty or blank
                // UserErstellt falls back to the logged-in user.
                if (!string.IsNullOrWhiteSpace(rueckmeldung.UserErstellt))
                    benutzerName = rueckmeldung.UserErstellt;
                EtikettenDruckManager etikettenDruckManager = new EtikettenDruckManager(mandant, benutzerName, mode, false);
                etikettenDruckManager.PrepareRueckmeldung(mandant, beleg, rueckmeldung);
                hasPrinted = etikettenDruckManager.Print(0, 0, false);
                #endregion

                return hasPrinted;
            }
            catch (Exception ex)
            {
                // Only the message is logged here; Entry logs the full exception again after this
                // rethrow.
                TraceLog.LogError($"ERROR GarritixHandler.{nameof(HandleRueckmeldungAfterSave)}: {ex.Message}");
                throw ex;
            }
        }

        #region Fertigungsauftragsbeleg

        /// <summary>
        /// Production-order counterpart of the document handler: fills the container from the order
        /// document through a new GarritixProxyHandlerPps; a null context yields false.
        /// </summary>
        private bool HandleFertigungsauftragProxyBelegToContainer(GarritixContextFertigungsbelegProxyFaBelegToContainer context)
        {
            TraceLog.LogVerbose("BEGIN HandleFertigungsauftragProxyBelegToContainer");
            try
            {
                if (context == null)
                    return false;

                GarritixProxyHandlerPps handler = new GarritixProxyHandlerPps();
                handler.BelegProxyBelegToContainer(context.FaBeleg, context.DataContainer);

                return true;
            }
            catch (Exception ex)
            {
                // Exception pseitig behandeln
                throw ex;
            }
        }

        /// <summary>
        /// Writes the container's label fields back into the production-order document; a null
        /// context yields false.
        /// </summary>
        private bool HandleFertigungsauftragProxyContainerToFaBeleg(GarritixContextFertigungsbelegProxyContainerToFaBeleg context)
        {
            TraceLog.LogVerbose("BEGIN HandleFertigungsauftragProxyContainerToFaBeleg");
            try
            {
                if (context == null)
                    return false;

                GarritixProxyHandlerPps handler = new GarritixProxyHandlerPps();
                handler.BelegProxyContainerToBeleg(context.FaBeleg, context.DataContainer);
                return true;
            }
            catch (Exception ex)
            {
                // Exception pseitig behandeln
                throw ex;
            }
        }

        /// <summary>
        /// Runs the named label service call against the production-order document; a null context
        /// yields false.
        /// </summary>
        private bool HandleFertigungsauftragProxyServiceCall(GarritixContextFertigungsbelegHandlerDataServiceCall context)
        {
            try
            {
                if (context == null)
                    return false;

                // As for sales documents, PrintPrepare and unknown names do nothing and still
                // return true.
                switch (context.ServiceCall)
                {
                    case ("belnetorBelegerfassungEtikettendruckPrepareForm"):
                        GarritixProxyHandlerPps.Prepare(context.Mandant, context.FaBeleg);
                        break;
                    case ("belnetorBelegerfassungEtikettendruckGroupConfigItems"):
                        GarritixProxyHandlerPps.GroupConfigItems(context.Mandant, context.FaBeleg);
                        break;
                    case ("belnetorBelegerfassungEtikettendruckPrintPrepare"):
                        break;
                }
                return true;
            }
            catch (Exception ex)
            {
                // Exception pseitig behandeln
                throw ex;
            }
        }
        #endregion

    }
    #endregion
}
