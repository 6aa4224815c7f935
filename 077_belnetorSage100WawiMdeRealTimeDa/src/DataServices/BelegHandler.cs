using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Core.Tools;
using belnetor.Mde;
using Renlarex.Core.Data;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Exceptions;
using belnetor.Sage100.RealTimeData.DataServices;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.FromSage;
using ArtikelMengenart = belnetor.Shared.FromSage.ArtikelMengenart;

namespace belnetor.Sage100.Wawi.Mde.RealTimeData.DataServices
{
    /// <summary>
    /// DataService for the MDE delivery notes
    /// </summary>
    public sealed class BelegHandler : IDisposable
    {
        #region Private fields

        /// <summary>
        /// Application code of the MDE document capture
        /// </summary>
        const string AppCodeBelegErfassung = "Application_ediMDEBelegErfassung.100000023.MDE";

        /// <summary>
        /// Part used for permission checks
        /// </summary>
        const string BasicEditPart = "Part";

        /// <summary>
        /// Stores the mandant to use for all interior database operations.
        /// </summary>
        readonly Mandant Mandant;

        /// <summary>
        /// Standard dispose flag
        /// </summary>
        bool disposedValue = false;

        #endregion

        #region  Constructor and cleanup
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="mandant">The valid Mandant to use</param>
        public BelegHandler(Mandant mandant)
        {
            Mandant = mandant;
        }

        /// <summary>
        /// Dispose
        /// </summary>
        /// <param name="disposing">Is true if called from Dispose</param>
        void Dispose(bool disposing)
        {
            // There is nothing to release, so this only sets the flag. The Mandant came from the
            // caller and is not disposed here.
            if (!disposedValue)
                disposedValue = true;
        }

        /// <summary>
        /// Dispose
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion


        /// <summary>
        /// Transfer all errors and warnings collected in the BelegErfassung into the result container.
        /// </summary>
        /// <param name="container">Result container of the current method</param>
        /// <param name="belegErfassung">BelegErfassung object with errors and warnings.</param>
        private static DataContainer BuildResultContainer(DataContainer container, BelegErfassung belegErfassung)
        {
            // Errors and warnings are merged into the given container and the same instance is
            // returned.
            DataServiceHelper.ErrorsAndWarningsToContainer(belegErfassung.Errors, container);
            return container;
        }

        /// <summary>
        /// Update a MDE delivery note ('Lieferschein').
        /// </summary>
        /// <param name="data">The DataContainer with merged update values. Also includes fields that do not allow updating to enable dynamic behavior.</param>
        /// <param name="requestVersionStamp">Version stamp of the original data.</param>
        /// <returns>Returns the DataContainer with the saved record.</returns>
        public DataContainer Update(DataContainer data, String requestVersionStamp, ref Boolean notFound, ref Boolean saveSuccess, ref String fieldNameError)
        {
            try
            {             
                var recordKey = ConversionHelper.ToString(data["RecordKey"]);
                var saveMode = (TableMode)ConversionHelper.ToInt16(data["SaveMode"]);
                var belegjahr = ConversionHelper.ToInt16(data["Belegjahr"]);

                var belegErfassung = new BelegErfassung(Mandant, recordKey, saveMode, belegjahr);
                // Update loads with true, unlike Load, which passes false.
                if (!belegErfassung.Load(true))
                {
                    notFound = true;
                    saveSuccess = false;
                    // The generic message is added only when Load produced no messages of its own.
                    // This keeps more specific errors from being buried or duplicated.
                    if (belegErfassung.Errors.Count == 0)
                        DataServiceHelper.ErrorMessageAddToObject(belegErfassung.Errors, $"Der Beleg '{recordKey}' konnte nicht geladen werden.", false);
                    return BuildResultContainer(data, belegErfassung);
                }

                // compare version to avoid concurrent updates
                var currentVersionStamp = DataServiceHelper.RowVersionToVersionStamp(belegErfassung.Beleg.BelegRowVersion);
                // The check runs before any container data is applied. A stale stamp therefore
                // aborts without touching the loaded document.
                if (!currentVersionStamp.Equals(requestVersionStamp, StringComparison.InvariantCulture))
                    throw new ConcurrencyException();

                //falls Positonen gelöscht wurden, werden diese aus der BelegErfassung gelöscht, da diese im Beleg mit Datacontainerstate.DeletedRow als flag geliefert werden)
                BelegHelper.HandleDeletedBelegPositionen(data, belegErfassung.Beleg);

                // pass container data to the BelegErfassung
                var proxy = new BelegProxy(data, Mandant);
                proxy.ContainerToBelegErfassung(belegErfassung);

                // A failed save still returns a container, rebuilt with the collected errors.
                // Callers must check saveSuccess and not rely on an exception.
                saveSuccess = belegErfassung.Save();

                // reset new container
                var result = proxy.BelegErfassungToContainer(belegErfassung);

                return BuildResultContainer(result, belegErfassung);
            }
            catch (OfficeLineException ole)
            {
                throw new OfficeLineException(ole.Message);
            }
        }

        /// <summary>
        /// Gets an existing mde Delivery note.
        /// </summary>
        /// <param name="recordKey"></param>
        /// <param name="saveMode">
        /// 0 .. edit, every other value loads the document read only
        /// </param>
        /// <param name="applicationJahr">Belegjahr der aufgerufenen Anwendung</param>
        /// <returns>Container with data and restsignature</returns>
        public DataContainer Load(string recordKey, short saveMode, short applicationJahr)
        {
            try
            {
                var beleg = new BelegErfassung(Mandant, recordKey, (TableMode)saveMode, applicationJahr);

                // If BeforeLoad fails, nothing is loaded. A container is still built and returned
                // so that the BeforeLoad errors reach the client.
                if (BelegValidation.BeforeLoad(Mandant, beleg.Errors, AppCodeBelegErfassung, BasicEditPart))
                { 
                    // A failed load is only reported as a warning. The empty container is still
                    // returned.
                    if (!beleg.Load(false))
                        beleg.Errors.AppendWarning(0, $"Der Beleg '{recordKey}' konnte nicht geladen werden: {beleg.Beleg.Errors.GetDescriptionSummary()}");
                    else
                    {
                        var belegart = MdeBelegartData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(),
                                                           beleg.Beleg.MdeBelegkennzeichen, true,
                                                           "abaMdeBelegarten");
                        beleg.HatPalettenlizenz = BasicFunctions.HasRVB();
                        beleg.BelegartLagerbewegungsrichtung = belegart.Bestandswirkung;

                        // Lieferschein kann nur im Readonlymode aufgerufen werden, falls keine Berechtigung vorhanden ist
                        belnetor.Sage100.RealTimeData.Helper.Berechtigungen berechtigung = new belnetor.Sage100.RealTimeData.Helper.Berechtigungen();
                        bool bupdate = berechtigung.CheckPermissionUpdate(Mandant, AppCodeBelegErfassung, BasicEditPart);
                        // A missing update permission does not block loading. The document opens
                        // read-only, and the message is severity Error so the client shows why it
                        // cannot edit.
                        if (bupdate == false)
                        {
                            beleg.ReadOnly = true;
                            beleg.Errors.Add(new ApplicationStateInfoItem(1,
                                $"{berechtigung.Errors.GetDescriptionSummary()}{Environment.NewLine}Der Beleg wird im ReadOnly-Modus geladen.",
                                "Load", ApplicationStateSeverity.Error));
                        }

                        // Per the saveMode contract, any value other than 0 forces read-only, even
                        // when update permission exists.
                        if (saveMode != 0)
                            beleg.ReadOnly = true;
                    } // If Load
                }// if BeforeLoad

                // set DirtyFlag=false
                beleg.SetParameter("SetDirtyFalse", -1);

                var proxy = new BelegProxy(beleg, Mandant);

                // The flag is applied after the proxy is built. The container state is derived
                // from the final ReadOnly value, which includes both the permission check and
                // saveMode.
                if (beleg.ReadOnly)
                    proxy.Container.State = DataContainerState.ReadOnly;

                return BuildResultContainer(proxy.Container, beleg);
            }
            catch (Exception ex)
            {
                throw new OfficeLineException(ex.Message);
            }
        }

        /// <summary>
        /// Execute method Part in Real-Time delivery note
        /// </summary>
        /// <param name="request"></param>
        /// <param name="fieldNameError"></param>
        /// <param name="appContext"></param>
        /// <returns></returns>
        public DataContainer ExecuteMethod(DataServiceExecuteRequest request, String fieldNameError, ApplicationContext appContext)
        {
            // merge passed container data into BelegErfassung
            var proxy = new BelegProxy((DataContainer)request.Data, Mandant);

            // All three fields are needed to construct the BelegErfassung below. A missing field
            // is reported before any work is done.
            if (!proxy.Container.ContainsField("RecordKey"))
                throw new ArgumentNullException("RecordKey");
            if (!proxy.Container.ContainsField("Belegjahr"))
                throw new ArgumentNullException("Belegjahr");
            if (!proxy.Container.ContainsField("SaveMode"))
                throw new ArgumentNullException("SaveMode");

            var belegjahr = ConversionHelper.ToInt16(proxy.Container["Belegjahr"]);
            var recordKey = ConversionHelper.ToString(proxy.Container["RecordKey"]);
            var saveMode = (TableMode)ConversionHelper.ToInt16(proxy.Container["SaveMode"]);
            // Load is never called here. The BelegErfassung is filled only from the container data
            // inside each case.
            BelegErfassung belegErfassung = new BelegErfassung(Mandant, recordKey, saveMode, belegjahr);
            switch (request.MethodName)
            {
                case "SetArtikel":
                    {
                        proxy.ContainerToBelegErfassung(belegErfassung);
                        belegErfassung.SetArtikel();
                        break;
                    }

                case "ChangeMengeart":
                    {
                        proxy.ContainerToBelegErfassung(belegErfassung);
                        var mengenartEnum = (ArtikelMengenart)(-1);
                        belegErfassung.ChangeMengeart(mengenartEnum);
                        break;
                    }

                case "ChangeMenge":
                    {
                        proxy.ContainerToBelegErfassung(belegErfassung);
                        belegErfassung.ChangeMenge();
                        break;
                    }

                case "LagerassiGetStoredDataOfMdeRefPos":
                    {
                        // IsDirty is read from the raw request data before the container is merged
                        // in.
                        var isDirty = ConversionHelper.ToBoolean(((DataContainer)request.Data)["IsDirty"]);
                        proxy.ContainerToBelegErfassung(belegErfassung);
                        var parameter3 = ConversionHelper.ToString(request.NamedParameters.TryGetItem("FunctionCallParameter3"));
                        // Both the parameter text and the key are lowercased, so the key match
                        // ignores case. A missing key falls back to "0", which is false.
                        bool isChargenabfrage = ConversionHelper.ToBoolean(StringExpression.GetParameter(parameter3.ToLower(), "AbfrageCharge".ToLower(), "0"));
                        bool isSeriennummernabfrage = ConversionHelper.ToBoolean(StringExpression.GetParameter(parameter3.ToLower(), "AbfrageSeriennummer".ToLower(), "0"));
                        belegErfassung.LagerassiGetStoredDataOfMdeRefPos(isChargenabfrage, isSeriennummernabfrage);
                        // If the client had no unsaved changes, the dirty flag and old messages
                        // are reset. Fetching stored assistant data then does not leave the
                        // document marked as changed.
                        if (!isDirty)
                        {
                            belegErfassung.SetParameter("ClearOldMessages", -1);
                            belegErfassung.SetParameter("SetDirtyFalse", -1);
                        }
                        break;
                    }

                case "LagerAssistentDataToRefPos":
                    {
                        proxy.ContainerToBelegErfassung(belegErfassung);
                        var parameter3 = ConversionHelper.ToString(request.NamedParameters.TryGetItem("FunctionCallParameter3"));
                        bool isChargenabfrage = ConversionHelper.ToBoolean(StringExpression.GetParameter(parameter3.ToLower(), "AbfrageCharge".ToLower(), "0"));
                        bool isSeriennummernabfrage = ConversionHelper.ToBoolean(StringExpression.GetParameter(parameter3.ToLower(), "AbfrageSeriennummer".ToLower(), "0"));
                        belegErfassung.LagerAssistendDataToRefPos(isChargenabfrage, isSeriennummernabfrage);
                        // Unlike the fetch above, writing assistant data into the position always
                        // marks the document dirty.
                        belegErfassung.SetParameter("SetDirtyTrue", -1);
                        break;
                    }

                case "ChangeVersandeinheit":
                    {
                        proxy.ContainerToBelegErfassung(belegErfassung);
                        belegErfassung.ChangeVersandeinheit();
                        break;
                    }

                default:
                    // For an unknown method name, the request data is returned unchanged, with no
                    // BelegErfassung round trip and no error added.
                    return request.Data;
            }

            var container = proxy.BelegErfassungToContainer(belegErfassung);
            // A container without a Uuid is treated as an invalid call. The error is attached to
            // the container rather than thrown.
            if (container.UuidValue == null)
            {
                belegErfassung.Errors.AppendError(0, $"Der Aufruf {request.MethodName} ist ungültig.");
                DataServiceHelper.ErrorsAndWarningsToContainer(belegErfassung.Errors, container);
            }
            return container;
        }
    }
}
