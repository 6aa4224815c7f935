/*
 * Exposes the Versandeinheit business object to the real-time data layer: metadata setup, an empty
 * template, single-item reads keyed by Versandeinheit and Belegjahr, create, update and
 * service-method execution. Each operation that touches stored data opens its own
 * VersandeinheitenManager in a using block. It converts between VersandeinheitMainContainer and
 * VersandeinheitMainDataContainer and lets VersandeinheitMainRepresentationHelper set
 * representation flags on the outgoing container. Create and Update share
 * SaveOrUpdateVersandeinheitMainContainer, which saves and then reloads the object. Manager errors
 * and info messages are copied onto the result or response, and exceptions inside the try blocks
 * become NotFound, ServerError or ErrorResponse results.
 */
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.RealTimeData.Helper;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using System;
using System.Collections.Generic;
using System.Linq;
using TraceLog = belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper.TraceLog;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataServices
{
    public class VersandeinheitDataService : DataServiceBase
    {
        #region Metadata
        /// <summary>
        /// Prepares the metadata for the deserialization process
        /// </summary>
        /// <param name="rawMetadata">The metadata</param>
        public override void PrepareMetadata(DataObjectBase rawMetadata)
        {
            // Metadata of any other type is left untouched.
            var dataStructure = rawMetadata as DataStructure;
            if (dataStructure != null)
            {
                // Versandeinheit becomes the first primary key field and Belegjahr the second,
                // each only if the structure contains a field of that name; this order must match
                // the order in which GetItem reads the decoded key parts.
                if (!String.IsNullOrEmpty("Versandeinheit"))
                {
                    var field = dataStructure.Fields.TryGetItem("Versandeinheit");
                    if (field != null)
                    {
                        dataStructure.PrimaryKeyField1 = "Versandeinheit";
                    }
                }
                if (!String.IsNullOrEmpty("Belegjahr"))
                {
                    var field = dataStructure.Fields.TryGetItem("Belegjahr");
                    if (field != null)
                    {
                        dataStructure.PrimaryKeyField2 = "Belegjahr";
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
        /// Builds a blank Versandeinheit for new-record entry. A fresh container for the current
        /// Mandant is converted and its key and version stamp are cleared so it carries no
        /// identity. Representation flags are then set with no business object and both flags
        /// false.
        /// </summary>
        public override DataActionResult<DataContainer> GetTemplate(DataActionRequest request)
        {
            var versandeinheitMainContainer = new VersandeinheitMainContainer(Mandant);
            var dataContainer = VersandeinheitMainDataContainer.ToDataContainer(Mandant, versandeinheitMainContainer);
            dataContainer.KeyValue = string.Empty;
            dataContainer.VersionStamp = string.Empty;

            var versandeinheitMainDataContainer = dataContainer as VersandeinheitMainDataContainer;
            VersandeinheitMainRepresentationHelper.SetRepresentationInformation(null,
                                                                                 versandeinheitMainDataContainer,
                                                                                 false,
                                                                                 false);

            return DataActionResult.Succeeded<DataContainer>(versandeinheitMainDataContainer);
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
            // DecodeKeys runs outside the try block, so an exception while decoding the key
            // reaches the caller instead of becoming NotFound.
            var parsedKeys = DecodeKeys(request.Key);
            try
            {
                using (var manager = new VersandeinheitenManager(this.Mandant, this.Context))
                {
                    // Key part 0 is the numeric Versandeinheit id, matching PrimaryKeyField1. Any
                    // exception while converting the parts or loading the object is logged and
                    // reported as NotFound, not as a server error.
                    var versandeinheitId = Conversion.ToInt64(parsedKeys[0]);
                    //parsedKeys[1] ~ belegjahr
                    var versandeinheitMainContainer = manager.GetVersandeinheit(versandeinheitId,
                                                                                Conversion.ToInt16(parsedKeys[1]),
                                                                                true);
                    if (versandeinheitMainContainer == null)
                    {
                        return DataActionResult.NotFound<DataContainer>();
                    }
                    var versandeinheitMainDataContainer = VersandeinheitMainDataContainer.ToDataContainer(Mandant, versandeinheitMainContainer);
                    var Transportfaehig = false;

                    // The loaded object is passed so the helper can work from it; both flags are
                    // false here, the second one taken from the Transportfaehig local.
                    VersandeinheitMainRepresentationHelper.SetRepresentationInformation(versandeinheitMainContainer,
                                                                                         versandeinheitMainDataContainer,
                                                                                         false,
                                                                                         Transportfaehig);
                    return DataActionResult.Succeeded<DataContainer>(versandeinheitMainDataContainer);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                return DataActionResult.NotFound<DataContainer>();
            }
        }
        #endregion GetItem

        #region GeList
        /// <summary>
        /// Returns a list (not applicable)
        /// </summary>
        /// <param name="request">The request</param>
        /// <returns>The result, containing the container list</returns>
        public override DataActionResult<DataContainerSet> GetList(DataActionRequest request)
        {
            // GetList always returns an empty, successful set, so no lists are served by this
            // service.
            var result = new DataContainerSet();
            return DataActionResult.Succeeded(result);
        }
        #endregion GetList

        #region Create
        /// <summary>
        /// Saves the incoming data through the shared save-and-reload path and returns the reloaded
        /// object. Unlike Update, any error recorded by the manager is turned into an
        /// ApplicationException. The caller then receives a ServerError whose message is the error
        /// summary, even though Save has already been called by that point.
        /// </summary>
        public override DataActionResult<DataContainer> Create(DataActionRequest<DataContainer> request)
        {
            try
            {
                using (var manager = new VersandeinheitenManager(Mandant, Context))
                {
                    var info = string.Empty;
                    var versandeinheitMainContainer = this.SaveOrUpdateVersandeinheitMainContainer(request, manager);

                    var versandeinheitMainDataContainer = VersandeinheitMainDataContainer.ToDataContainer(Mandant, versandeinheitMainContainer);

                    // This call passes only the two containers, whereas GetItem and Update pass
                    // explicit flags.
                    VersandeinheitMainRepresentationHelper.SetRepresentationInformation(versandeinheitMainContainer,
                                                                                         versandeinheitMainDataContainer);

                    // request.Data is replaced with the representation-ready container, and that
                    // same object is returned in the result.
                    request.Data = versandeinheitMainDataContainer;

                    if (manager.Errors.Any())
                    {
                        throw new ApplicationException(manager.Errors.GetDescriptionSummary());
                    }

                    TraceLog.Logger.Information("Methode 'Create' beendet.");
                    var result = DataActionResult.Succeeded(request.Data);
                    // Errors is empty here because any error threw above; the manager's info
                    // messages are still passed along with the result.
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
        #endregion

        /// <summary>
        /// Converts request.Data into a VersandeinheitMainContainer and saves it. On success it
        /// reloads the object by the Versandeinheit and Belegjahr captured before the save, falling
        /// back to a new empty container if the reload finds nothing. When Save returns false, the
        /// unsaved container built from the request is returned unchanged, and the caller sees the
        /// failure through manager.Errors.
        /// </summary>
        private VersandeinheitMainContainer SaveOrUpdateVersandeinheitMainContainer(DataActionRequest<DataContainer> request, VersandeinheitenManager manager)
        {
            var versandeinheitMainDataContainer = new VersandeinheitMainDataContainer(request.Data);
            var versandeinheitMainContainer = versandeinheitMainDataContainer.FromDataContainer(manager.Mandant);

            string info;
            // The keys are read before Save so that the reload uses the values the request
            // supplied; the reload passes false as its third argument, unlike the true used in
            // GetItem.
            var versandeinheit = versandeinheitMainContainer.Versandeinheit;
            var belegjahr = versandeinheitMainContainer.Belegjahr;

            var isSaved = manager.Save(versandeinheitMainContainer, versandeinheitMainDataContainer, false, out info);
            if (isSaved)
                versandeinheitMainContainer = manager.GetVersandeinheit(versandeinheit, belegjahr, false) ?? new VersandeinheitMainContainer(this.Mandant);
            else
            { }
            return versandeinheitMainContainer;
        }

        #region Execute
        /// <summary>
        /// Executes a service method
        /// </summary>
        /// <param name="request">The request</param>
        /// <returns></returns>
        public override DataServiceExecuteResponse Execute(DataServiceExecuteRequest request)
        {
            // initialInfo is passed by reference to ExecuteMethod and then handed on to
            // BuildResultMessages, so text written by the helper reaches the message-building
            // step.
            var initialInfo = string.Empty;
            try
            {
                DataContainer resultData;
                IList<string> infoMessageList;
                ApplicationStateInfo errors;
                using (var manager = new VersandeinheitenManager(this.Mandant, this.Context))
                {
                    // Errors and info messages are read while the manager is still alive inside
                    // the using block; the references are kept for use after it is disposed.
                    resultData = VersandeinheitHelper.ExecuteMethod(manager, request, ref initialInfo);
                    errors = manager.Errors;
                    infoMessageList = manager.InfoMessageList;
                }

                // The response starts as a success. BuildResultMessages may then change its status
                // and messages, and manager errors or info messages are appended only when there
                // are any.
                var response = DataServiceExecuteResponse.SuccessResponse(resultData);
                var operationStatus = response.Status;
                var operationMessages = response.Messages;
                // Status and messages are passed by reference into locals and then copied back
                // into the response.
                BuildResultMessages(resultData, false, true, initialInfo, ref operationStatus, ref operationMessages);
                response.Status = operationStatus;
                response.Messages = operationMessages;
                if (errors.Any() || infoMessageList.Any())
                    RepresentationHelper.AppendErrorsToResponse(response, errors, infoMessageList);
                return response;
            }
            catch (Exception ex)
            {
                // Exceptions here are returned as an error response without being written to
                // TraceLog, unlike in the other operations.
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
            // Uses the same save-and-reload path as Create, but manager errors are only logged as
            // a warning. The result is still marked succeeded and carries the errors appended by
            // AppendErrorsToResult.
            try
            {
                using (var manager = new VersandeinheitenManager(this.Mandant, this.Context))
                {
                    var info = string.Empty;
                    var versandeinheitMainContainer = this.SaveOrUpdateVersandeinheitMainContainer(request, manager);

                    var versandeinheitMainDataContainer = VersandeinheitMainDataContainer.ToDataContainer(Mandant, versandeinheitMainContainer);

                    // Representation uses three explicit flags here (true, false, false), which
                    // differs from both Create and GetItem.
                    VersandeinheitMainRepresentationHelper.SetRepresentationInformation(versandeinheitMainContainer,
                                                                                         versandeinheitMainDataContainer,
                                                                                         true,
                                                                                         false,
                                                                                         false);
                    request.Data = versandeinheitMainDataContainer;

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
