/*
 * Serves the analysis characteristics of one production-order document position as a data service,
 * addressed by the two integer keys BelID and BelPosID. PrepareMetadata registers those key fields
 * on the metadata structure. GetTemplate and GetItem turn an entity into a container with
 * representation information. Update writes a posted container back and answers with the record as
 * re-read afterwards, and Execute passes named actions to ErfassungsHelper. GetItem, Update and
 * Execute each create their own ErfassungsManager in a using block, so no manager state carries
 * over from one request to the next.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Renlarex.Core.Data;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Tools;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.Representation;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Shared.SData.Syndication;
using Renlarex.Shared.SData;

using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;
using Renlarex.OfficeLine.Shared;
using DataServiceHelper = belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.DataServiceHelper;


namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataServices
{
    /// <summary>
    /// Pflege Analyse-Merkmale in einer Produktionsauftrag-Belegposition
    /// </summary>
    public class AnalysenMerkmaleMainFaBelegPositionDataService : DataServiceBase
	{
		//
		// PrimaryKeys
		// 
		private const string KeyField1 = "BelID";
        private const string KeyField2 = "BelPosID";
        private const string KeyField3 = "";


        /// <summary>
        /// Preparation
        /// </summary>
        public override void PrepareMetadata(DataObjectBase rawMetadata)
        {
            // The cast yields null for any metadata object that is not a DataStructure, and then
            // no primary key is set at all.
            DataStructure structure = rawMetadata as DataStructure;
            if (structure != null)
            {
                if (!string.IsNullOrEmpty(KeyField1))
                {
                    // A key name is assigned only when the structure really contains a field of
                    // that name, so a key whose field is absent leaves its PrimaryKeyField slot
                    // unchanged rather than pointing at a field that does not exist.
                    DataFieldObjectBase field = structure.Fields.TryGetItem(KeyField1);
                    if (field != null)
                        structure.PrimaryKeyField1 = KeyField1;
                }
                if (!string.IsNullOrEmpty(KeyField2))
                {
                    DataFieldObjectBase field = structure.Fields.TryGetItem(KeyField2);
                    if (field != null)
                        structure.PrimaryKeyField2 = KeyField2;
                }
                if (!string.IsNullOrEmpty(KeyField3))
                {
                    DataFieldObjectBase field = structure.Fields.TryGetItem(KeyField3);
                    if (field != null)
                        structure.PrimaryKeyField3 = KeyField3;
                }
            }
        }

        /// <summary>
        /// Returns a container for a new, blank entity. The representation builder is created from
        /// this service's metadata, any hidden fields the entity container already reports are
        /// merged into it, and the built result then replaces the container's own representation
        /// information.
        /// </summary>
        public override DataActionResult<DataContainer> GetTemplate(DataActionRequest request)
        {
            belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.AnalysenMerkmaleMainFaBelegPositionItem item = new belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.AnalysenMerkmaleMainFaBelegPositionItem();

            DataContainer container = new DataContainer();
            GetDefaultTemplate(container);

            RepresentationInformationBuilder builder = DataServiceHelper.CreateRepresentationInformationBuilder(true, MetadataAsDataStructure, MetadataDataEditPart);

            container = AnalysenMerkmaleMainFaBelegPositionDataContainer.ToDataContainer(Mandant, item);

            // The hidden-field list is copied only when the container carries representation
            // information with a non-empty list; otherwise the built representation holds only the
            // builder's metadata-based settings.
            RepresentationInformation info = container.GetRepresentationInformation();
            if (info != null)
                if (!string.IsNullOrEmpty(info.HiddenFields))
                    builder.AddHiddenFields(info.HiddenFields);
            container.SetRepresentationInformation(builder.Build());

            return DataActionResult<DataContainer>.Succeeded(container);
        }


        /// <summary>
        /// Loads one position by its two decoded keys. Every exception inside the try block is
        /// logged and reported as NotFound, including the IndexOutOfRangeException that indexing
        /// raises when the request key decodes to fewer than two parts.
        /// </summary>
        public override DataActionResult<DataContainer> GetItem(DataActionRequest request)
        {
            string[] keys = DecodeKeys(request.Key);
            try
            {
                using (belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.ErfassungsManager manager = new belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.ErfassungsManager(this.Mandant, this.Context))
                {
                    int key1 = ConversionHelper.ToInt32(keys[0]);
                    int key2 = ConversionHelper.ToInt32(keys[1]);

                    // When the manager finds no record, a blank entity is used instead, so the
                    // caller gets a successful but empty container rather than NotFound.
                    belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.AnalysenMerkmaleMainFaBelegPositionItem item = manager.GetAnalysenMerkmaleMainFaBelegPositionItem(key1, key2) ?? new AnalysenMerkmaleMainFaBelegPositionItem();
                    belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers.AnalysenMerkmaleMainFaBelegPositionDataContainer container = DataContainers.AnalysenMerkmaleMainFaBelegPositionDataContainer.ToDataContainer(this.Mandant, item);
                    // The flags passed here are the same three (true, false, false) that Update
                    // uses when it rebuilds the container after saving.
                    RepresentationHelperPpsFaBelegPosAnalysenMerkmale.SetRepresentationInformation(container, item, true, false, false);

                    return DataActionResult.Succeeded<DataContainer>(container);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                return DataActionResult.NotFound<DataContainer>();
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



        /// <summary>
        /// Saves the posted fields through the manager and, on success, returns the freshly
        /// reloaded record. Nothing is caught here, so an exception from the conversions or the
        /// manager reaches the caller unchanged.
        /// </summary>
        public override DataActionResult<DataContainer> Update(DataActionRequest<DataContainer> request)
        {
            using (belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.ErfassungsManager manager = new belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.ErfassungsManager(this.Mandant, this.Context))
            {
                // Clearing first means the information summary attached below holds only the
                // messages gathered while this update runs.
                manager.InfoMessageList.Clear();

                // The keys are read from the posted data before saving because they are needed
                // again afterwards to reload the stored record.
                int belID = ConversionHelper.ToInt32(request.Data[KeyField1]);
                int belPosID = ConversionHelper.ToInt32(request.Data[KeyField2]);

                belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers.AnalysenMerkmaleMainFaBelegPositionDataContainer container = new AnalysenMerkmaleMainFaBelegPositionDataContainer(request.Data);
                if (manager.UpdateFaBelegPosAnalysenMerkmaleMain(container))
                {
                    ApplicationStateInfo info = new ApplicationStateInfo();
                    // Errors are collected even after a successful save; a non-empty list becomes
                    // an Error message on a result whose status is still Succeeded.
                    manager.Errors.CopyTo(info);

                    AnalysenMerkmaleMainFaBelegPositionItem item = manager.GetAnalysenMerkmaleMainFaBelegPositionItem(belID, belPosID);
                    // If the reload finds nothing, request.Data keeps the originally posted
                    // container, and that is what the result returns.
                    if (item != null)
                    {
                        request.Data = (DataContainer)AnalysenMerkmaleMainFaBelegPositionDataContainer.ToDataContainer(this.Mandant, item);
                        RepresentationHelperPpsFaBelegPosAnalysenMerkmale.SetRepresentationInformation((AnalysenMerkmaleMainFaBelegPositionDataContainer)request.Data, item, true, false, false);
                    }

                    DataActionResult<DataContainer> result = DataActionResult<DataContainer>.Succeeded(request.Data);
                    // Errors take precedence over information: with two copied errors the result
                    // gets the message "Fehlermeldungen vorhanden. (2)" with the error summary as
                    // its detail. Information messages are attached only when no error was copied.
                    if (info.Count > 0)
                        result.Messages.Add(new DataActionResultMessage() { Severity = DataActionResultMessageSeverity.Error, Message = string.Format("Fehlermeldungen vorhanden. ({0})", info.Count), MessageCode = "SERVERERROR", Detail = info.GetDescriptionSummary(), StackTrace = "" });
                    else
                    {
                        if (manager.InfoMessageList.Count > 0)
                            result.Messages.Add(new DataActionResultMessage() { Severity = DataActionResultMessageSeverity.Information, Message = manager.GetInfoMessageSummary(), MessageCode = "", Detail = manager.GetInfoMessageSummary(), StackTrace = "" });
                    }

                    return result;
                }
                else
                {
                    // On failure the manager's error summary becomes the server error text, and
                    // AppendErrorsToResult then adds the individual errors and information
                    // messages to that same result.
                    Exception ex = new ApplicationException(manager.Errors.GetDescriptionSummary());
                    DataActionResult<DataContainer> result = DataActionResult.ServerError<DataContainer>(ex.Message, ex);
                    RepresentationHelper.AppendErrorsToResult(result, manager.Errors, manager.InfoMessageList);
                    return result;
                }
            }
        }

        public override DataActionResult Delete(DataActionRequest request)
        {
            throw new NotImplementedException("Delete");
        }

        /// <summary>
        /// Runs a named action through ErfassungsHelper with a fresh manager, which is disposed
        /// before the response is built. huid starts empty and is passed by ref so the helper can
        /// set it before BuildResultMessages reads it. Any exception, from the helper or from
        /// building the messages, becomes an error response.
        /// </summary>
        public override DataServiceExecuteResponse Execute(DataServiceExecuteRequest request)
        {
            string huid = string.Empty;

            try
            {
                DataContainer result;
                using (belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.ErfassungsManager ErfManager = new belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.ErfassungsManager(this.Mandant, this.Context))
                {
                    result = ErfassungsHelper.ExecuteMainFaBelegPosPosMethod(ErfManager, request, ref huid);
                }

                DataServiceExecuteResponse response = DataServiceExecuteResponse.SuccessResponse(result);

                DataActionResultStatus status = response.Status;
                DataActionResultMessages messages = response.Messages;

                // status and messages are local copies passed by ref and are written back to the
                // response afterwards.
                BuildResultMessages(result, false, true, huid, ref status, ref messages);
                response.Status = status;
                response.Messages = messages;

                return response;
            }
            catch (Exception ex)
            {
                return DataServiceExecuteResponse.ErrorResponse(ex);
            }
        }



    }
}
