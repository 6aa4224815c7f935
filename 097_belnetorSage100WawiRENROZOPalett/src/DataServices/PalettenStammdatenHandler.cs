/*
 * Serves one kind of master record, keyed by Versandeinheit and Belegjahr, to a data service
 * through three entry points. Load reads the record into a DataContainer, Update saves a container
 * after checking its version stamp, and ExecuteMethod runs a named action on the record as the
 * container describes it. Each entry point builds a PalettenStamm for the stored Mandant, and a
 * PalettenStammdatenProxy copies data between the container and the PalettenStamm in both
 * directions. Messages collected in PalettenStamm.Errors are copied into the returned container.
 * Changed or unchanged state reaches the client as SetDirtyTrue or SetDirtyFalse parameters on the
 * Palette.
 */
using Renlarex.Core.Data;
using System;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using static Renlarex.Core.Tools.ConversionHelper;
using belnetor.Shared.FromSage;
using Renlarex.Shared.RealTimeData.Common;
using belnetor.Sage100.RealTimeData.DataServices;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Shared.RealTimeData.Common.Exceptions;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper;
using TraceLog = belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper.TraceLog;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataServices
{
    public class PalettenStammdatenHandler : IDisposable
    {
        #region "private"
        /// <summary>
        /// Shared context for every PalettenStamm built here and for the Kontokorrent and Adressen
        /// lookups; it is passed in by the caller and never disposed here.
        /// </summary>
        private readonly Mandant Mandant;

        #region IDisposable Support
        /// <summary>
        /// Set by Dispose so that repeated Dispose calls do nothing further.
        /// </summary>
        private bool disposedValue = false;

        #endregion
        #endregion

        #region "public"

        public PalettenStammdatenHandler(Mandant mandant)
        {
            Mandant = mandant;
        }

    #region Dispose

        /// <summary>
        /// Only flips the flag; the handler releases nothing itself, so the Mandant stays usable by
        /// its owner afterwards.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion

        #region BuildResultContainer

        /// <summary>
        /// Copies the errors and warnings of palettenStamm into the given container and returns
        /// that same instance, so callers can pass either the request container or a freshly built
        /// one.
        /// </summary>
        private static DataContainer BuildResultContainer(DataContainer container, PalettenStamm palettenStamm)
        {
            //Errors
            DataServiceHelper.ErrorsAndWarningsToContainer(palettenStamm.Errors, container);
            //Return
            return container;
        }

        #endregion

        #region Update

        /// <summary>
        /// Speichert das Container-Objekt in VersandeinheitenStamm
        /// </summary>
        /// <param name="data"></param>
        /// <param name="requestVersionStamp"></param>
        /// <param name="notFound"></param>
        /// <param name="saveSuccess"></param>
        /// <param name="fieldNameError"></param>
        /// <returns></returns>
        public DataContainer Update(DataContainer data, string requestVersionStamp, ref bool notFound, ref bool saveSuccess, ref string fieldNameError)
        {
            // notFound is only ever set to true here; if the record loads, the caller's initial
            // value is left as it was.
            try
            {
                // Both key fields are read straight from the container; unlike ExecuteMethod,
                // their presence is not checked first.
                var Versandeinheit = Conversion.ToInt64(data["PAL_Versandeinheit"]);
                var Belegjahr = ConversionHelper.ToInt16(data["PAL_Belegjahr"]);

                var palettenStamm = new PalettenStamm(Mandant, Versandeinheit, Belegjahr);

                // neuladen, falls Timestamp sich geändert hat
                if (!palettenStamm.Load(true))
                {
                    notFound = true;
                    saveSuccess = false;
                    // The generic message is added only when Load left no message of its own, so a
                    // more specific reason is not buried under it.
                    if (palettenStamm.Errors.Count == 0)
                        DataServiceHelper.ErrorMessageAddToObject(palettenStamm.Errors, string.Format("Der Versandeinheit '{0}' konnte nicht geladen werden.", Versandeinheit), false);

                    // Returns the caller's own container with the messages attached, without
                    // writing any of its fields into the record.
                    return BuildResultContainer(data, palettenStamm);  // in dem Fehlerfall abbrechen
                }

                // The stored row timestamp is turned into a string and Base64-encoded so it can be
                // compared with the stamp the client received on Load. If the row was saved
                // elsewhere in between, the stamps differ and the exception is thrown before any
                // container data reaches the record.
                var loadedTimestamp = (Tools.ConvertTimestampByteArrayToString(palettenStamm.Palette.Timestamp)).Base64Encode();
                if (!loadedTimestamp.Equals(requestVersionStamp, StringComparison.InvariantCulture))
                    throw new ConcurrencyException();//DataService loggt intern den Fehler geht als Exception wieder raus

                //Proxy 
                var proxy = new PalettenStammdatenProxy(data, Mandant);
                // Overwrites the loaded record with the client's values; this must follow the
                // timestamp check and precede Save.
                proxy.ContainerToPalettenStamm(palettenStamm);

                //Versandeinheit Speichern
                saveSuccess = palettenStamm.Save();

                // neuladen
                if (!palettenStamm.Load(true))
                {
                    // A failed reload after saving turns saveSuccess back to false, even if Save
                    // itself reported success.
                    notFound = true;
                    saveSuccess = false;
                    if (palettenStamm.Errors.Count == 0)
                        DataServiceHelper.ErrorMessageAddToObject(palettenStamm.Errors, string.Format("Der Versandeinheit '{0}' konnte nicht geladen werden.", Versandeinheit), false);

                    return BuildResultContainer(data, palettenStamm);  // in dem Fehlerfall abbrechen
                }

                // The result is rebuilt from the reloaded record, so the client gets values and a
                // timestamp that match the database after saving.
                var result = proxy.PalettenStammToContainer(palettenStamm);

                return BuildResultContainer(result, palettenStamm);
            }
            catch (OfficeLineException ex)
            {
                // Only the message of the caught exception is carried into the new one.
                throw new OfficeLineException(ex.Message);
            }
        }

        #endregion

        #region Load

        /// <summary>
        /// Laden des Versandeinheiten-Containers zur naturalen und generellen Anzeige
        /// </summary>
        /// <param name="versandeinheit"></param>
        /// <param name="belegjahr"></param>
        /// <returns></returns> 
        public DataContainer Load(long versandeinheit, short belegjahr)
        {
            try
            {
                // The record object is created even when BeforeLoad refuses, so the proxy below
                // still has something to build a container from.
                var palettenStamm = new PalettenStamm(Mandant, versandeinheit, belegjahr);

                // When this check fails, nothing is loaded, and the returned container holds an
                // empty record plus whatever messages the check added.
                if (BelegValidation.BeforeLoad(Mandant, palettenStamm.Errors, "Application_ediVersandeinheitenStamm.100000023.RENROZO_VE_Verwaltung", "Part"))
                {
                    //load Palette
                    if (!palettenStamm.Load(false))
                        palettenStamm.Errors.AppendWarning(0, string.Format("Versandeiheit '{0}' konnte nicht geladen werden: {1}", versandeinheit, palettenStamm.Errors.GetDescriptionSummary()));
                    else
                    {
                        // The permission check runs only after a successful load and uses the same
                        // application key and part as BeforeLoad.
                        var berechtigungen = new belnetor.Sage100.RealTimeData.Helper.Berechtigungen();
                        var berechtigungsPrüfungWAWI = berechtigungen.CheckPermissionUpdate(this.Mandant, "Application_ediVersandeinheitenStamm.100000023.RENROZO_VE_Verwaltung", "Part");
                        if (!berechtigungsPrüfungWAWI)
                        {
                            // A missing update permission does not block loading. The record is
                            // flagged read-only and an Information entry tells the user why.
                            palettenStamm.ReadOnly = true;
                            palettenStamm.Errors.Add(new ApplicationStateInfoItem(1, berechtigungen.Errors.GetDescriptionSummary() + Environment.NewLine + "Versandeinheit wird im ReadOnly-Modus geladen.", "Load", ApplicationStateSeverity.Information));
                        }
                    }
                }

                // A fresh load counts as unchanged, so the dirty flag is cleared before the
                // container is built.
                ParameterHelper.SetParameter(palettenStamm.Palette.Parameters, "SetDirtyFalse", -1);

                var proxy = new PalettenStammdatenProxy(palettenStamm, Mandant);

                // The read-only flag set above reaches the client only through this container
                // state.
                if (palettenStamm.ReadOnly)
                    proxy.Container.State = DataContainerState.ReadOnly;

                return BuildResultContainer(proxy.Container, palettenStamm);
            }
            catch (Exception ex)
            {
                // Every failure is logged here and then passed on as an OfficeLineException
                // carrying the original message.
                TraceLog.LogException(ex);
                throw new OfficeLineException(ex.Message);
            }
        }

        #endregion

        #region ExecuteMethod

        /// <summary>
        /// Ausführen der ExecuteMethoden des DataServices
        /// </summary>
        /// <param name="request"></param>
        /// <param name="fieldNameError"></param>
        /// <param name="appContext"></param>
        /// <returns></returns>
        public DataContainer ExecuteMethod(DataServiceExecuteRequest request, string fieldNameError, ApplicationContext appContext)
        {
            // Works on the container sent by the client; the record is never read from the
            // database on this path.
            var proxy = new PalettenStammdatenProxy(request.Data, Mandant);

            // Both key fields must be present, and the exception names whichever one is missing.
            if (!proxy.Container.ContainsField("PAL_Versandeinheit"))
                throw new ArgumentNullException("PAL_Versandeinheit");

            if (!proxy.Container.ContainsField("PAL_Belegjahr"))
                throw new ArgumentNullException("PAL_Belegjahr");

            var Versandeinheit = Conversion.ToInt64(proxy.Container["PAL_Versandeinheit"]);
            var Belegjahr = ConversionHelper.ToInt16(proxy.Container["PAL_Belegjahr"]);

            // The record is built from the keys without Load; the next step fills it entirely from
            // the container, including unsaved client edits.
            var palettenStamm = new PalettenStamm(Mandant, Versandeinheit, Belegjahr);

            // load data in container object
            proxy.ContainerToPalettenStamm(palettenStamm);

            // Handle method execution
            switch (request.MethodName)
            {
                // Accepted without any change, yet it still goes through the container round trip
                // below.
                case "PaletteChangeIstInBestand":
                    break;

                case "PalettePosChangeMenge":
                    HandlePalettePosChangeMenge(proxy, palettenStamm);
                    break;

                case "PalettePosChangeMengeBasis":
                    HandlePalettePosChangeMengeBasis(proxy, palettenStamm);
                    break;

                case "PaletteChangeKunde":
                    HandlePaletteChangeKunde(palettenStamm);
                    break;

                case "PaletteChangeLieferant":
                    HandlePaletteChangeLieferant(palettenStamm);
                    break;

                // The options for this method arrive as a single string in the named parameter
                // FunctionCallParameter3.
                case "LagerassiGetStoredDataOfPalPos":
                    var LagerassiGetStoredDataOfPalPosFunctionCallParameter3 = ConversionHelper.ToString(request.NamedParameters.TryGetItem("FunctionCallParameter3").Value);
                    HandleLagerassiGetStoredDataOfPalPos(palettenStamm, LagerassiGetStoredDataOfPalPosFunctionCallParameter3);
                    break;

                case "LagerAssistentDataToPalPos":
                    var LagerAssistentDataToPalPosFunctionCallParameter3 = ConversionHelper.ToString(request.NamedParameters.TryGetItem("FunctionCallParameter3").Value);
                    HandleLagerAssistentDataToPalPos(palettenStamm, LagerAssistentDataToPalPosFunctionCallParameter3);
                    break;

                // An unknown method name returns the request data unchanged, with no proxy round
                // trip and no message.
                default:
                    return request.Data;
            }

            // Change data element (transform container)
            var result = proxy.PalettenStammToContainer(palettenStamm);

            // A container rebuilt without a Uuid is treated as an invalid call, and its error is
            // written straight into the result.
            if (result.UuidValue == null)
            {
                palettenStamm.Errors.AppendError(0, "Der Aufruf " + request.MethodName + " ist ungültig.");
                DataServiceHelper.ErrorsAndWarningsToContainer(palettenStamm.Errors, result);
            }

            return result;
        }

        //Execut Methods
        public void HandlePalettePosChangeMenge(PalettenStammdatenProxy proxy,PalettenStamm palettenStamm)
        {
            // Recalculates the position quantity on the record and then marks it changed for the
            // client.
            palettenStamm.ChangePalettenPosMenge();
            ParameterHelper.SetParameter(palettenStamm.Palette.Parameters, "SetDirtyTrue", -1);
        }

        /// <summary>
        /// Basis variant of the method above; it also marks the record as changed.
        /// </summary>
        public void HandlePalettePosChangeMengeBasis(PalettenStammdatenProxy proxy, PalettenStamm palettenStamm)
        {
            palettenStamm.ChangePalettenPosMengeBasis();
            ParameterHelper.SetParameter(palettenStamm.Palette.Parameters, "SetDirtyTrue", -1);
        }

        /// <summary>
        /// Looks up the account in Palette.Kunde and, if it is a debtor account (KtoArt "D") with
        /// an address, copies matchcode, address number and the delivery address into the Kunde
        /// fields.
        /// </summary>
        public void HandlePaletteChangeKunde(PalettenStamm palettenStamm)
        {
            // If the account is not found, the Kunde fields keep their current values and the
            // record is reported as unchanged.
            var kontokorrent = Mandant.MainDevice.Entities.Kontokorrent.GetItem(palettenStamm.Palette.Kunde, Mandant.Id);
            if (kontokorrent == null)
            {
                ParameterHelper.SetParameter(palettenStamm.Palette.Parameters, "SetDirtyFalse", -1);
                return;
            }
            // Accounts of any other type are rejected in the same way as an unknown account.
            if(kontokorrent.KtoArt != "D")
            {
                ParameterHelper.SetParameter(palettenStamm.Palette.Parameters, "SetDirtyFalse", -1);
                return;
            }
            var adresse = Mandant.MainDevice.Entities.Adressen.GetItem(kontokorrent.AdresseValue, Mandant.Id);
            if (adresse == null)
            {
                ParameterHelper.SetParameter(palettenStamm.Palette.Parameters, "SetDirtyFalse", -1);
                return;
            }
            palettenStamm.Palette.KundeMatchcode = kontokorrent.Matchcode;
            palettenStamm.Palette.KundeAdressNr = kontokorrent.AdresseValue;
            palettenStamm.Palette.KundeAnrede = adresse.AnredeValue;
            palettenStamm.Palette.KundeLand = adresse.LieferLandValue;
            palettenStamm.Palette.KundeName1 = adresse.Name1Value;
            palettenStamm.Palette.KundeName2 = adresse.Name2Value;
            // Place, postcode, street, addition and country come from the Liefer fields of the
            // address, while salutation and names come from its general fields.
            palettenStamm.Palette.KundeOrt = adresse.LieferOrtValue;
            palettenStamm.Palette.KundePLZ = adresse.LieferPLZValue;
            palettenStamm.Palette.KundeStrasse = adresse.LieferStrasseValue;
            palettenStamm.Palette.KundeZusatz = adresse.LieferZusatzValue;
            // The ILN is read from the user-defined address field USER_ILN and converted to a
            // string.
            palettenStamm.Palette.KundeILN = ConversionHelper.ToString(adresse.UserDefinedFields["USER_ILN"].Value);
            ParameterHelper.SetParameter(palettenStamm.Palette.Parameters, "SetDirtyTrue", -1);
        }

        /// <summary>
        /// Same flow as the Kunde handler, but for Palette.Lieferant, and it accepts only accounts
        /// of type "K".
        /// </summary>
        public void HandlePaletteChangeLieferant(PalettenStamm palettenStamm)
        {
            var kontokorrent = Mandant.MainDevice.Entities.Kontokorrent.GetItem(palettenStamm.Palette.Lieferant, Mandant.Id);
            if (kontokorrent == null)
            {
                ParameterHelper.SetParameter(palettenStamm.Palette.Parameters, "SetDirtyFalse", -1);
                return;
            }
            // For a different account type the handler returns without copying any field and
            // without setting a dirty parameter.
            if (kontokorrent.KtoArt != "K")
            {
                return;
            }
            var adresse = Mandant.MainDevice.Entities.Adressen.GetItem(kontokorrent.AdresseValue, Mandant.Id);
            if (adresse == null)
            {
                ParameterHelper.SetParameter(palettenStamm.Palette.Parameters, "SetDirtyFalse", -1);
                return;
            }
            palettenStamm.Palette.LieferantMatchcode = kontokorrent.Matchcode;
            palettenStamm.Palette.LieferantAdressNr = kontokorrent.AdresseValue;
            palettenStamm.Palette.LieferantAnrede = adresse.AnredeValue;
            palettenStamm.Palette.LieferantLand = adresse.LieferLandValue;
            palettenStamm.Palette.LieferantName1 = adresse.Name1Value;
            palettenStamm.Palette.LieferantName2 = adresse.Name2Value;
            palettenStamm.Palette.LieferantOrt = adresse.LieferOrtValue;
            palettenStamm.Palette.LieferantPLZ = adresse.LieferPLZValue;
            palettenStamm.Palette.LieferantStrasse = adresse.LieferStrasseValue;
            palettenStamm.Palette.LieferantZusatz = adresse.LieferZusatzValue;
            // Like the Kunde ILN, taken from the user-defined field USER_ILN.
            palettenStamm.Palette.LieferantILN = ConversionHelper.ToString(adresse.UserDefinedFields["USER_ILN"].Value);
            ParameterHelper.SetParameter(palettenStamm.Palette.Parameters, "SetDirtyTrue", -1);
        }

        /// <summary>
        /// Fetches stored warehouse data for the pallet positions. The option string decides
        /// whether batches (AbfrageCharge) and serial numbers (AbfrageSeriennummer) are included.
        /// </summary>
        public void HandleLagerassiGetStoredDataOfPalPos(PalettenStamm palettenStamm, string LagerassiGetStoredDataOfPalPosFunctionCallParameter3)
        {
            try
            {
                // The dirty state is read before the fetch, because the fetch itself may change
                // the record.
                var IsDirty = ConversionHelper.ToBoolean(ParameterHelper.GetParameter<short>(palettenStamm.Palette.Parameters, "IsDirty"));

                // The option string and the key are both lowercased, so the key matches in any
                // case. A key that is absent falls back to "0".
                var AbfrageCharge = ConversionHelper.ToBoolean(StringExpression.GetParameter(LagerassiGetStoredDataOfPalPosFunctionCallParameter3.ToLower(), "AbfrageCharge".ToLower(), "0"));
                var AbfrageSeriennummer = ConversionHelper.ToBoolean(StringExpression.GetParameter(LagerassiGetStoredDataOfPalPosFunctionCallParameter3.ToLower(), "AbfrageSeriennummer".ToLower(), "0"));
                
                palettenStamm.LagerassiGetStoredDataOfPalPos(AbfrageCharge, AbfrageSeriennummer);

                // If the record was unchanged before the fetch, old messages are cleared and it is
                // reported as unchanged again. A plain lookup then does not make a clean record
                // look edited, while an already edited record keeps its dirty state.
                if (!IsDirty)
                {
                    ParameterHelper.SetParameter(palettenStamm.Palette.Parameters, "ClearOldMessages", -1);
                    ParameterHelper.SetParameter(palettenStamm.Palette.Parameters, "SetDirtyFalse", -1);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // Logs and rethrows the same exception, keeping its stack trace.
                throw;
            }
        }

        /// <summary>
        /// Writes warehouse assistant data into the pallet positions, with the same option string
        /// format as the fetch handler above.
        /// </summary>
        public void HandleLagerAssistentDataToPalPos(PalettenStamm palettenStamm, string LagerAssistentDataToPalPosFunctionCallParameter3)
        {
            try
            {
                var AbfrageCharge = ConversionHelper.ToBoolean(StringExpression.GetParameter(LagerAssistentDataToPalPosFunctionCallParameter3.ToLower(), "AbfrageCharge".ToLower(), "0"));
                var AbfrageSeriennummer = ConversionHelper.ToBoolean(StringExpression.GetParameter(LagerAssistentDataToPalPosFunctionCallParameter3.ToLower(), "AbfrageSeriennummer".ToLower(), "0"));

                palettenStamm.LagerAssistendDataToPalPos(AbfrageCharge, AbfrageSeriennummer);

                // Unlike the fetch handler, this one always marks the record as changed once the
                // transfer returns without an exception.
                ParameterHelper.SetParameter(palettenStamm.Palette.Parameters, "SetDirtyTrue" , -1);
            }
            catch (Exception ex)
            {
                // Logs and rethrows the same exception, keeping its stack trace.
                TraceLog.LogException(ex);
                throw;
            }
        }
        #endregion

        #endregion
    }
}
