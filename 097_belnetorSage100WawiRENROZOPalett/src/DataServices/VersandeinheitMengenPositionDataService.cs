/*
 * Serves quantity positions (VersandeinheitMengenPosition) to the real-time data layer, keyed by a
 * single CollectionKey. GetTemplate and GetItem do not read stored data: both build a fresh
 * business object in memory and convert it with
 * VersandeinheitMengenPositionDataContainer.ToDataContainer. Update fills a new object from the
 * incoming data container, passes it to VersandeinheitenManager.SaveMengenPosition, and returns
 * the container with flags set by VersandeinheitMengenRepresentationHelper. Execute routes service
 * methods through the same VersandeinheitenManager and VersandeinheitHelper.ExecuteMethod used for
 * Versandeinheit. Manager errors and info messages are appended to results instead of being
 * thrown.
 */
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers.MengenPosition;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.RealTimeData.Helper;
using Renlarex.Core.Data;
using Renlarex.Core.Entity;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Collections.Generic;
using System.Linq;
using TraceLog = belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper.TraceLog;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataServices
{
    public class VersandeinheitMengenPositionDataService : DataServiceBase
    {
        #region Metadata
        /// <summary>
        /// Prepares the metadata for the deserialization process
        /// </summary>
        /// <param name="rawMetadata">The metadata</param>
        public override void PrepareMetadata(DataObjectBase rawMetadata)
        {
            // Only DataStructure metadata is changed; any other type passes through untouched.
            var dataStructure = rawMetadata as DataStructure;
            if (dataStructure != null)
            {
                // CollectionKey is the only primary key field and is set only when the structure
                // has a field of that name; GetItem reads it back from the first decoded key part.
                if (!String.IsNullOrEmpty("CollectionKey"))
                {
                    var field = dataStructure.Fields.TryGetItem("CollectionKey");
                    if (field != null)
                    {
                        dataStructure.PrimaryKeyField1 = "CollectionKey";
                    }
                }
                if (!String.IsNullOrEmpty(string.Empty/*PrimaryKeyField2: not presented yet*/))
                {
                    var field = dataStructure.Fields.TryGetItem(string.Empty /*PrimaryKeyField2: not presented yet*/);
                    if (field != null)
                    {
                        dataStructure.PrimaryKeyField2 = string.Empty /*PrimaryKeyField2: not presented yet*/;
                    }
                }
                if (!String.IsNullOrEmpty(string.Empty/*PrimaryKeyField3: not presented yet*/))
                {
                    var field = dataStructure.Fields.TryGetItem(string.Empty /*PrimaryKeyField3: not presented yet*/);
                    if (field != null)
                    {
                        dataStructure.PrimaryKeyField3 = string.Empty /*PrimaryKeyField3: not presented yet*/;
                    }
                }
                if (!String.IsNullOrEmpty(string.Empty/*PrimaryKeyField4: not presented yet*/))
                {
                    var field = dataStructure.Fields.TryGetItem(string.Empty /*PrimaryKeyField4: not presented yet*/);
                    if (field != null)
                    {
                        dataStructure.PrimaryKeyField4 = string.Empty /*PrimaryKeyField4: not presented yet*/;
                    }
                }
                if (!String.IsNullOrEmpty(string.Empty/*PrimaryKeyField5: not presented yet*/))
                {
                    var field = dataStructure.Fields.TryGetItem(string.Empty /*PrimaryKeyField5: not presented yet*/);
                    if (field != null)
                    {
                        dataStructure.PrimaryKeyField5 = string.Empty /*PrimaryKeyField5: not presented yet*/;
                    }
                }
            }
        }
        #endregion Metadata
        #region GetTemplate
        /// <summary>
        /// Builds an empty position for new-record entry with its key and version stamp cleared;
        /// unlike the Versandeinheit template, no representation helper is applied.
        /// </summary>
        public override DataActionResult<DataContainer> GetTemplate(DataActionRequest request)
        {
            var container = new VersandeinheitMengenPosition(base.Mandant);
            var dataContainer = VersandeinheitMengenPositionDataContainer.ToDataContainer(base.Mandant, container);
            dataContainer.KeyValue = string.Empty;
            dataContainer.VersionStamp = string.Empty;

            var dataContainerDummy7 = dataContainer as VersandeinheitMengenPositionDataContainer;
            return DataActionResult.Succeeded<DataContainer>(dataContainerDummy7);
        }
        #endregion GetTemplate

        #region GetItem
        /// <summary>
        /// Returns an item with the given key
        /// </summary>
        /// <param name="request">The request</param>
        /// <returns>The result, containing the found item or indicating that the item could not be found</returns>
        public override DataActionResult<DataContainer> GetItem(DataActionRequest request)
        {
            // No manager or store is queried. The result is a new position whose only value taken
            // from the request is the CollectionKey from the first key part, so the call succeeds
            // for any key that decodes and converts.
            TraceLog.LogVerbose("VersandeinheitMengenPositionDataService.GetItem");
            // DecodeKeys is outside the try block, so a failure while decoding is not turned into
            // a ServerError here.
            var parsedKeys = DecodeKeys(request.Key);
            DataContainer dataContainer = new DataContainer();

            try
            {
                //container erstellen
                VersandeinheitMengenPosition container = null;

                container = new VersandeinheitMengenPosition(Mandant);
                container.CollectionKey = ConversionHelper.ToString(parsedKeys[0], true);

                // dc erstellen
                var dataContainer1 = VersandeinheitMengenPositionDataContainer.ToDataContainer(Mandant, container);

                return DataActionResult.Succeeded<DataContainer>(dataContainer1);
            }
            catch (Exception ex)
            {
                // Exceptions become ServerError here, whereas the Versandeinheit GetItem reports
                // them as NotFound.
                TraceLog.LogException(ex);
                return DataActionResult.ServerError<DataContainer>(ex);
            }
        }
        #endregion GetItem

        #region Execute
        /// <summary>
        /// Executes a service method
        /// </summary>
        /// <param name="request">The request</param>
        /// <returns></returns>
        public override DataServiceExecuteResponse Execute(DataServiceExecuteRequest request)
        {
            // The flow matches the Versandeinheit service exactly. The request goes to
            // VersandeinheitHelper.ExecuteMethod with a VersandeinheitenManager, then the status
            // and messages are rebuilt and any errors or info messages are appended.
            var initialInfo = string.Empty;
            try
            {
                DataContainer resultData;
                IList<string> infoMessageList;
                ApplicationStateInfo errors;
                using (var manager = new VersandeinheitenManager(this.Mandant, this.Context))
                {
                    // Errors and info messages are captured before the manager is disposed at the
                    // end of the using block.
                    resultData = VersandeinheitHelper.ExecuteMethod(manager, request, ref initialInfo);
                    errors = manager.Errors;
                    infoMessageList = manager.InfoMessageList;
                }

                var response = DataServiceExecuteResponse.SuccessResponse(resultData);
                var operationStatus = response.Status;
                var operationMessages = response.Messages;
                BuildResultMessages(resultData, false, true, initialInfo, ref operationStatus, ref operationMessages);
                response.Status = operationStatus;
                response.Messages = operationMessages;
                if (errors.Any() || infoMessageList.Any())
                    RepresentationHelper.AppendErrorsToResponse(response, errors, infoMessageList);
                return response;
            }
            catch (Exception ex)
            {
                // Exceptions are returned as an error response without being logged.
                return DataServiceExecuteResponse.ErrorResponse(ex);
            }

        }
        #endregion Execute

        #region Update
        /// <summary>
        /// Updates an item
        /// </summary>
        /// <param name="request">The request</param>
        /// <returns>The result, containing the updated item or information about the error that ocurred</returns>
        public override DataActionResult<DataContainer> Update(DataActionRequest<DataContainer> request)
        {
            try
            {
                using (var manager = new VersandeinheitenManager(this.Mandant, this.Context))
                {
                    string info;
                    // A new position is filled from request.Data via FillBo instead of loading a
                    // stored one, so everything SaveMengenPosition receives comes from the
                    // request.
                    var container = new VersandeinheitMengenPosition(this.Mandant);
                    //calc-Feld ( MengenPositionJsonResult-Json "[{"PositionsNummer":1,"lohnartenNummer":"PP","minuten":1.0}]" ) holen aus dc
                    var versandeinheitMengenPositionDataContainer = new VersandeinheitMengenPositionDataContainer(request.Data);
                    VersandeinheitMengenPositionDataContainer.FillBo(Mandant, container, versandeinheitMengenPositionDataContainer);

                    var jsonStrg = container.MengenPositionJsonResult;
                    // The boolean returned by SaveMengenPosition does not change what is returned:
                    // both outcomes continue to the representation step. A failed save surfaces
                    // through manager.Errors and the info messages appended below.
                    if (manager.SaveMengenPosition(container, versandeinheitMengenPositionDataContainer, out info))
                    {
                    }
                    else
                    {

                    }
                    // The flags match the Versandeinheit Update (true, false, false); the object
                    // passed is the one filled from the request, not a reloaded copy.
                    VersandeinheitMengenRepresentationHelper.SetRepresentationInformation(container,
                                                                                                versandeinheitMengenPositionDataContainer,
                                                                                                true,
                                                                                                false,
                                                                                                false);
                    // request.Data is set to the wrapper that was built from it and has now been
                    // given representation information.
                    request.Data = versandeinheitMengenPositionDataContainer;

                    // Errors are only logged as a warning; the result is still marked succeeded,
                    // with the errors appended to it.
                    if (manager.Errors.Any())
                    {
                        TraceLog.Logger.Warning("Methode 'Update': " + manager.Errors.GetDescriptionSummary());
                    }
                    var result = DataActionResult.Succeeded(request.Data);
                    RepresentationHelper.AppendErrorsToResult(result, manager.Errors, manager.InfoMessageList);
                    return result;
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                return DataActionResult.ServerError<DataContainer>(ex);
            }
        }
        #endregion Update
    }
}
