/*
 * Moves custom account-article fields between documents, positions and the proxy data container,
 * and runs the account-article checks for proxy saves, position additions, position changes and
 * service calls. The container methods come in pairs: one fills the container for the push, the
 * other writes the pulled values back, and both sides use the same field names. The container
 * methods throw ArgumentException for a wrong context type and rethrow other exceptions after
 * logging, whereas the position and service-call handlers turn exceptions into error 25020 on the
 * context's Errors. Check results are gathered in an ApplicationStateInfo and then copied or
 * summarised.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Customizing;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegProxyEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.Helper;
using belnetor.Sage100.Wawi.ErwKundLiefPflege.RealTimeData.ServiceCalls;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege.GARRITIX
{
    /// <summary>
    /// This class handles Garritix messages from the 'Beleg.proxy' (e.g. RealtimeData)    
    /// </summary>
    public static class GarritixProxyHandler
    {
        #region entries from other sources

        /// <summary>
        /// Füllen des Datacontainers aus den Eigenschaften des Beleges (für den Push)
        /// </summary>
        internal static bool BelegToContainer(IGarritixContext context)
        {
            try
            {
                // The as cast yields null for a null or differently typed context, and the throw
                // expression turns both cases into an ArgumentException.
                var garritixContext = context as GarritixContextBelegProxyBelegToContainer
                                 ?? throw new ArgumentException("GarritixContext ungültig.", nameof(context));

                // Text
                var kontoArtikelIdText = BasicFunctions.GetBelegKontoArtikelIdText(garritixContext.Beleg);
                // The text is stored under the same key that ContainerToBeleg reads back after the
                // pull.
                garritixContext.DataContainer.Fill("AbaKontoArtikelIdText", kontoArtikelIdText);

                // Id
                var erfassungsId = BasicFunctions.GetBelegErfassungsId(garritixContext.Mandant, garritixContext.Beleg);
                // The capture id is written under the key that ContainerToBeleg reads back as an
                // int.
                garritixContext.DataContainer.Fill("AbaKontoArtikelErfassungsId", erfassungsId);

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Ergänzen von Positions-Feldern und Füllen des Datacontainers für den Push
        /// </summary>
        internal static bool BelegPositionToContainer(IGarritixContext context)
        {
            try
            {
                // Same type check as in BelegToContainer, here for the position context.
                var garritixContext = context as GarritixContextBelegPositionProxyBelegPositionToContainerPosition
                                 ?? throw new ArgumentException("GarritixContext ungültig.", nameof(context));

                // Befüllen des Positions-Container Anteils.
                // Die Konstruktion sorgt für Fehlerfreiheit auch wenn die Parameter nicht im Container vorhanden sind
                if (garritixContext.Position.GARRITIXProperties.ExistParameter("BelnetorArtikelLieferantMengeneinheit"))
                {
                    // Both fields are always written, with "" and 0 as defaults, so the container
                    // carries a complete position record even when the position never received
                    // these properties.
                    garritixContext.DataContainerPosition.Fill("BelnetorArtikelLieferantMengeneinheit", garritixContext.Position.GARRITIXProperties.StringValues["BelnetorArtikelLieferantMengeneinheit"]);
                }
                else garritixContext.DataContainerPosition.Fill("BelnetorArtikelLieferantMengeneinheit", "");

                if (garritixContext.Position.GARRITIXProperties.ExistParameter("BelnetorArtikelLieferantMengeneinheitModus"))
                {
                    // The mode comes from IntegerValues, so it stays an int in the container and
                    // matches the GetValue<int> read in ContainerToBelegPosition.
                    garritixContext.DataContainerPosition.Fill("BelnetorArtikelLieferantMengeneinheitModus", garritixContext.Position.GARRITIXProperties.IntegerValues["BelnetorArtikelLieferantMengeneinheitModus"]);
                }
                else garritixContext.DataContainerPosition.Fill("BelnetorArtikelLieferantMengeneinheitModus", 0);

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Füllen der Eigenschaften des Beleges aus den Container-Daten (nach dem Pull)
        /// </summary>
        internal static bool ContainerToBeleg(IGarritixContext context)
        {
            try
            {
                var garritixContext = context as GarritixContextBelegProxyContainerToBeleg
                                 ?? throw new ArgumentException("GarritixContext ungültig.", nameof(context));

                // Text
                string kontoArtikelIdText = garritixContext.DataContainer.GetValue<string>("AbaKontoArtikelIdText");
                // Both values are read with GetValue without first checking FieldNames, relying on
                // the fields that BelegToContainer wrote for the push.
                BasicFunctions.SetBelegKontoArtikelIdText(garritixContext.Beleg, kontoArtikelIdText);

                // Id
                int erfassungsId = garritixContext.DataContainer.GetValue<int>("AbaKontoArtikelErfassungsId");
                BasicFunctions.SetBelegErfassungsId(garritixContext.Beleg, erfassungsId);

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Sichern der ergänzten Positions-Container-Felder im Beleg-Container
        /// </summary>
        internal static bool ContainerToBelegPosition(IGarritixContext context)
        {
            try
            {
                var garritixContext = context as GarritixContextBelegPositionProxyContainerPositionToBelegPosition
                                 ?? throw new ArgumentException("GarritixContext ungültig.", nameof(context));

                // Befüllen des Positions-Container Anteils                
                if (garritixContext.DataContainerPosition.FieldNames.Any(x => x == "BelnetorArtikelLieferantMengeneinheit"))
                {
                    // Fields are looked up by exact, case-sensitive name in FieldNames; a missing
                    // field resets the position property to "" or 0 instead of keeping its
                    // previous value.
                    garritixContext.Position.GARRITIXProperties.StringValues["BelnetorArtikelLieferantMengeneinheit"] =
                        garritixContext.DataContainerPosition.GetValue<string>("BelnetorArtikelLieferantMengeneinheit");
                }
                else garritixContext.Position.GARRITIXProperties.StringValues["BelnetorArtikelLieferantMengeneinheit"] = "";

                // Example: a container without the mode field sets the position's mode to 0, the
                // same default that BelegPositionToContainer writes when the property is absent.
                if (garritixContext.DataContainerPosition.FieldNames.Any(x => x == "BelnetorArtikelLieferantMengeneinheitModus"))
                {
                    garritixContext.Position.GARRITIXProperties.IntegerValues["BelnetorArtikelLieferantMengeneinheitModus"] =
                        garritixContext.DataContainerPosition.GetValue<int>("BelnetorArtikelLieferantMengeneinheitModus");
                }
                else garritixContext.Position.GARRITIXProperties.IntegerValues["BelnetorArtikelLieferantMengeneinheitModus"] = 0;

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
        #endregion

        public static bool BelegProxyBeforeSave(Mandant mandant, Beleg beleg)
        {
            try
            {
                // Collects the messages of the check so that a failure can be reported as one
                // summary text.
                ApplicationStateInfo applicationStateInfo = new ApplicationStateInfo();

                // Kontoartikelentity-Check und Abgleich zur Positionsartikel
                if (KontoArtikelHelper.CheckBelegKontoArtikel(mandant, beleg, true, applicationStateInfo) == false)
                {
                    // The failure is appended to the document's own Errors with code 25020 and the
                    // summary; the callers in GarritixHandler read or copy the errors from there.
                    beleg.Errors.AppendError(25020, applicationStateInfo.GetDescriptionSummary());
                    return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }



        internal static void HandleBelegProxyServiceCall(IGarritixContext context)
        {
            // The direct cast sits outside the try block, so a wrong context type throws
            // InvalidCastException up to Entry instead of becoming an error entry.
            var garritixContext = (GarritixContextBelegProxyServiceCall)context;

            try
            {
                // Service call names are compared exactly; DummyRoundTrip and any unknown name do
                // nothing, so such a call only causes the round trip.
                switch (garritixContext.ServiceCall)
                {
                    case "DummyRoundTrip":
                        /* do nothing cause we are in a rountrip */
                        break;

                    case "KontoArtikelInfoPrepare":
                        // Bereitstellen von Kontenartikelinformationen
                        BelegServiceCalls.PreprareKontoArtikelInfo(garritixContext.Mandant, garritixContext.Beleg);
                        break;

                    // The named parameters of the call are passed on unchanged to the service
                    // implementation.
                    case "abaSetArtikelLieferantMengeneinheit":
                        // Service für BO-Positions-Dialog
                        BelegServiceCalls.SetArtikelLieferantMengeneinheit(garritixContext.Mandant, garritixContext.Beleg, garritixContext.NamedParameters);
                        break;

                    default:
                        /* do nothing */
                        break;
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // Exceptions are not rethrown here: they are logged and added as error 25020 with
                // the exception message, and Entry still returns true.
                garritixContext.Errors.AppendError(25020, ex.Message);
            }
        }

        internal static void HandleBelegPositionProxyAddArtikelposition(IGarritixContext context)
        {
            // As with the service call, this cast is outside the try and is not turned into an
            // error entry.
            var garritixContext = (GarritixContextBelegPositionProxyAddArtikelposition)context;
            try
            {
                ApplicationStateInfo applicationStateInfo = new ApplicationStateInfo();

                // The check runs with false as its third argument, unlike the change and save
                // paths, which pass true.
                if (KontoArtikelHelper.CheckBelegKontoArtikel(garritixContext.Mandant, garritixContext.Position, false, out BelegPosition newPosition, applicationStateInfo) == false)
                {
                    // On failure every collected message is copied into the context's Errors; on
                    // success messages are copied only when at least one warning exists, so a
                    // clean check leaves Errors untouched.
                    applicationStateInfo.CopyTo(garritixContext.Errors);
                    return;
                }
                else if (applicationStateInfo.NumberOfWarnings > 0)
                {
                    applicationStateInfo.CopyTo(garritixContext.Errors);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                garritixContext.Errors.AppendError(25020, ex.Message);
            }
        }

        internal static void HandleBelegPositionProxyChangeArtikelposition(IGarritixContext context)
        {
            var garritixContext = (GarritixContextBelegPositionProxyChangeArtikelposition)context;
            try
            {
                // Only a change of the unit of measure triggers the account-article check; every
                // other change kind is just logged at verbose level.
                switch (garritixContext.Aenderung)
                {
                    case Positionsaenderung.ArtikelpositionMengeneinheit:
                        {
                            // Prüfung der Kontoartikeldaten
                            ApplicationStateInfo applicationStateInfo = new ApplicationStateInfo();

                            // Same check as for new positions but with true as third argument;
                            // errors and warnings reach the context's Errors in the same way.
                            if (KontoArtikelHelper.CheckBelegKontoArtikel(garritixContext.Mandant, garritixContext.Position, true, out BelegPosition newPosition, applicationStateInfo) == false)
                            {
                                applicationStateInfo.CopyTo(garritixContext.Errors);
                                return;
                            }
                            else if (applicationStateInfo.NumberOfWarnings > 0)
                            {
                                applicationStateInfo.CopyTo(garritixContext.Errors);
                            }
                        }
                        break;

                    default:
                        TraceLog.Logger.Verbose($"Der GarritixContext für '{garritixContext.Aenderung}' ist nicht unterstützt.");
                        break;
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // Exception handling matches the other proxy handlers: logged, recorded as error
                // 25020, not rethrown.
                garritixContext.Errors.AppendError(25020, ex.Message);
            }
        }

    }
}
