/*
 * Provides a real-time data service for the analysis attribute header of one resource position,
 * keyed by the position id BelPosID. GetTemplate returns a container built from an empty item.
 * GetItem and Update load the item through an ErfassungsManager and convert it to a container with
 * its representation information. Execute passes the request to ErfassungsHelper. Each operation
 * opens its own manager in a using block, so no manager state is shared between calls.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.Representation;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.OfficeLine.Shared.Representation;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Shared.SData;
using Renlarex.Shared.SData.Syndication;
using System;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataServices
{
    public class AnalysenMerkmaleMainRessourcenPosDataService : DataServiceBase
    {
        /// <summary>
        /// BelPosID is the only key; the empty KeyField2 and KeyField3 are skipped in
        /// PrepareMetadata, so only the first primary key is set.
        /// </summary>
        private const string KeyField1 = "BelPosID";
        private const string KeyField2 = "";
        private const string KeyField3 = "";

        /// <summary>
        /// A key name is assigned only when it is non-empty and the structure contains a field of
        /// that name. Metadata that is not a DataStructure is left unchanged.
        /// </summary>
        public override void PrepareMetadata(DataObjectBase rawMetadata)
        {
            var dataStructure = rawMetadata as DataStructure;
            if (dataStructure != null)
            {
                // Set the primary key fields of the data model. You can set the same data field for the different keys.
                if (!string.IsNullOrEmpty(KeyField1))
                {
                    var dataField = dataStructure.Fields.TryGetItem(KeyField1);
                    if (dataField != null)
                        dataStructure.PrimaryKeyField1 = KeyField1;
                }

                if (!string.IsNullOrEmpty(KeyField2))
                {
                    var dataField = dataStructure.Fields.TryGetItem(KeyField2);
                    if (dataField != null)
                        dataStructure.PrimaryKeyField2 = KeyField2;
                }

                if (!string.IsNullOrEmpty(KeyField3))
                {
                    var dataField = dataStructure.Fields.TryGetItem(KeyField3);
                    if (dataField != null)
                        dataStructure.PrimaryKeyField3 = KeyField3;
                }
            }
        }

        public override DataActionResult<DataContainer> GetTemplate(DataActionRequest request)
        {
            var item = new AnalysenMerkmaleMainRessourcenPosItem();
            DataContainer container;
            container = new DataContainer();
            GetDefaultTemplate(container);

            // The builder starts from the service's metadata; hidden fields reported by the item
            // container are merged in before the builder's result replaces the container's
            // representation information.
            var representationInformationBuilder = DataServiceHelper.CreateRepresentationInformationBuilder(true, MetadataAsDataStructure, MetadataDataEditPart);
            container = AnalysenMerkmaleMainRessourcenPosDataContainer.ToDataContainer(Mandant, item);

            var containerRepInfo = container.GetRepresentationInformation();
            // Only non-null representation information with a non-empty HiddenFields value adds
            // anything to the builder.
            if (containerRepInfo != null)
                if (!string.IsNullOrEmpty(containerRepInfo.HiddenFields))
                    representationInformationBuilder.AddHiddenFields(containerRepInfo.HiddenFields);
            container.SetRepresentationInformation(representationInformationBuilder.Build());

            return DataActionResult<DataContainer>.Succeeded(container);
        }

        public override DataActionResult<DataContainer> GetItem(DataActionRequest request)
        {
            var keys = DecodeKeys(request.Key);

            try
            {
                using (var manager = new ErfassungsManager(Mandant, Context))
                {
                    // The first decoded key is taken as the integer position id; if reading,
                    // converting or loading throws, the exception is logged and NotFound is
                    // returned.
                    var belPosId = keys[0].ToInt32();
                    // A position without stored data still yields Succeeded, with a container
                    // built from an empty item.
                    var item = manager.GetAnalysenMerkmaleMainRessourceItem(belPosId) ?? new AnalysenMerkmaleMainRessourcenPosItem();
                    var container = AnalysenMerkmaleMainRessourcenPosDataContainer.ToDataContainer(Mandant, item);
                    // Uses the same representation call and flags as Update, so both return
                    // containers shaped the same way.
                    RepresentationHelperPpsRessourcenPosAnalysenMerkmale.SetRepresentationInformation(container, item, true, false, false);
                    var result = DataActionResult<DataContainer>.Succeeded(container);
                    return result;
                }
            }
            catch (Exception exc)
            {
                TraceLog.LogException(exc);
                return DataActionResult<DataContainer>.NotFound();
            }
        }

        public override DataActionResult<DataContainerSet> GetList(DataActionRequest request)
        {
            throw new NotImplementedException("GetList");
        }

        public override DataActionResult<DataContainer> Create(DataActionRequest<DataContainer> request)
        {
            throw new NotImplementedException("Create");
        }

        public override DataActionResult<DataContainer> Update(DataActionRequest<DataContainer> request)
        {
            using (var manager = new ErfassungsManager(Mandant, Context))
            {
                // Info messages are cleared first, so the summary returned later covers only this
                // update.
                manager.InfoMessageList.Clear();
                // The position id is read from the incoming data so the saved item can be reloaded
                // afterwards.
                var belPosId = request.Data[KeyField1].ToInt32();
                var container = new AnalysenMerkmaleMainRessourcenPosDataContainer(request.Data);

                if (manager.UpdateRessourcenAnalysenMerkmaleMain(container))
                {
                    var errors = new ApplicationStateInfo();
                    // Copies the errors right after the update and before the reload, and this
                    // copy decides which message is attached.
                    manager.Errors.CopyTo(errors);
                    var item = manager.GetAnalysenMerkmaleMainRessourceItem(belPosId);
                    // If the reload returns null, the incoming request data is returned unchanged
                    // as the success payload.
                    if (item != null)
                    {
                        request.Data = AnalysenMerkmaleMainRessourcenPosDataContainer.ToDataContainer(Mandant, item);
                        RepresentationHelperPpsRessourcenPosAnalysenMerkmale.SetRepresentationInformation((AnalysenMerkmaleMainRessourcenPosDataContainer)request.Data, item, true, false, false);
                    }
                    var result = DataActionResult<DataContainer>.Succeeded(request.Data);
                    // Errors take precedence over info messages: with two errors the text is
                    // "Fehlermeldungen vorhanden. (2)" with their summary as detail, and info
                    // messages are then not reported.
                    if (errors.Count > 0)
                        result.Messages.Add(new DataActionResultMessage { Severity = DataActionResultMessageSeverity.OperationNotCompletedError, Message = $"Fehlermeldungen vorhanden. ({errors.Count})", MessageCode = "SERVERERROR", Detail = errors.GetDescriptionSummary(), StackTrace = "" });
                    else if (manager.InfoMessageList.Count > 0)
                        result.Messages.Add(new DataActionResultMessage { Severity = DataActionResultMessageSeverity.Info, Message = manager.GetInfoMessageSummary(), MessageCode = "", Detail = manager.GetInfoMessageSummary(), StackTrace = "" });
                    return result;
                }

                // When the update fails, the manager's error summary becomes a ServerError result,
                // and all errors and info messages are appended to it.
                var exc = new ApplicationException(manager.Errors.GetDescriptionSummary());
                var errorResult = DataActionResult<DataContainer>.ServerError(exc.Message, exc);
                belnetor.Sage100.RealTimeData.Helper.RepresentationHelper.AppendErrorsToResult(errorResult, manager.Errors, manager.InfoMessageList);
                return errorResult;
            }
        }

        public override DataActionResult Delete(DataActionRequest request)
        {
            throw new NotImplementedException("Delete");
        }

        public override DataServiceExecuteResponse Execute(DataServiceExecuteRequest request)
        {
            var errorMessage = string.Empty;
            try
            {
                DataContainer resultData;
                using (var manager = new ErfassungsManager(Mandant, Context))
                {
                    // The helper reports problems through errorMessage, which is later turned into
                    // result messages.
                    resultData = ErfassungsHelper.ExecuteMainRessourcenPosMethod(manager, request, ref errorMessage);
                }

                var result = DataServiceExecuteResponse.SuccessResponse(resultData);
                // Status and Messages are copied to locals because C# cannot pass properties by
                // ref, then written back after BuildResultMessages adjusts them.
                var status = result.Status;
                var messages = result.Messages;
                BuildResultMessages(resultData, false, true, errorMessage, ref status, ref messages);
                result.Status = status;
                result.Messages = messages;

                return result;
            }
            catch(Exception exc)
            {
                // Any exception from the helper or from building the messages yields an error
                // response instead of propagating.
                return DataServiceExecuteResponse.ErrorResponse(exc);
            }
        }

    }
}
