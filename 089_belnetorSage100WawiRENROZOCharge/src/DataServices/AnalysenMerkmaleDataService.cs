/*
 * Serves one kind of record, analysis characteristics keyed by MerkmalID, to a data service
 * framework by reading, creating, updating, deleting and running service functions on them. Nearly
 * every operation opens a disposable ErfassungsManager for the current Mandant and Context, works
 * through it, and converts the entity to or from an AnalysenMerkmaleDataContainer. Reads and saves
 * attach representation information to the returned container. Create is routed through Update,
 * which tells a new record from an existing one by a MerkmalID of zero. Listing is not provided.
 */
namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataServices
{
    using Renlarex.Core.Data;
    using Renlarex.Core.Tools;
    using Helper;
    using Helper.Representation;
    using Integration.Data;
    using Integration.Logging;
    using Renlarex.OfficeLine.Shared;
    using Renlarex.OfficeLine.Shared.RealTimeData;
    using Renlarex.Shared.RealTimeData.Common;
    using Renlarex.Shared.RealTimeData.Common.Utilities;
    using Renlarex.Shared.SData;
    using belnetor.Sage100.RealTimeData.Helper;
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Represents the AnalysenMerkmale data service.
    /// </summary>
    public class AnalysenMerkmaleDataService : DataServiceBase
    {
        #region Const

        /// <summary>
        /// Key field names used by PrepareMetadata; KeyField1 is also the field Update reads the
        /// record ID from.
        /// </summary>
        private const string KeyField1 = "MerkmalID";
        private const string KeyField2 = "";
        private const string KeyField3 = "";

        #endregion

        /// <summary>
        /// Invoke on each request after <see cref="IObjectContext.PostProcess"/> to fill metadata definition with needed information.
        /// </summary>
        public override void PrepareMetadata(DataObjectBase rawMetadata)
        {
            // Metadata that is not a DataStructure is left untouched.
            var metadata = rawMetadata as DataStructure;
            if (metadata != null)
            {
                // Primary key definitions
                if (!string.IsNullOrEmpty(KeyField1))
                {
                    // A key is assigned only when its constant is non-empty and the metadata
                    // actually has a field of that name, so a missing field leaves the primary key
                    // slot unset instead of pointing at nothing.
                    var pkField = metadata.Fields.TryGetItem(KeyField1);
                    if (pkField != null)
                        metadata.PrimaryKeyField1 = KeyField1;
                }
                if (!string.IsNullOrEmpty(KeyField2))
                {
                    var pkField = metadata.Fields.TryGetItem(KeyField2);
                    if (pkField != null)
                        metadata.PrimaryKeyField2 = KeyField2;
                }
                if (!string.IsNullOrEmpty(KeyField3))
                {
                    var pkField = metadata.Fields.TryGetItem(KeyField3);
                    if (pkField != null)
                        metadata.PrimaryKeyField3 = KeyField3;
                }
            }
        }

        public override DataActionResult<DataContainer> GetTemplate(DataActionRequest request)
        {
            DataContainer mergedTemplate;
            var emptyMerkmal = new Chargen.Entities.AnalysenMerkmaleItem(this.Mandant);

            mergedTemplate = new DataContainer();
            base.GetDefaultTemplate(mergedTemplate);

            // The builder is created before the template so that hidden fields already carried by
            // the entity's container can be merged into it below.
            var repBuilder = belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.DataServiceHelper.CreateRepresentationInformationBuilder(true, this.MetadataAsDataStructure, this.MetadataDataEditPart);

            // The template is built from a fresh entity for the current Mandant, so it carries
            // that entity's default values.
            mergedTemplate = DataContainers.AnalysenMerkmaleDataContainer.ToDataContainer(emptyMerkmal);

            var existingRep = mergedTemplate.GetRepresentationInformation();
            // Hidden fields already on the container are kept by adding them to the new builder,
            // because the SetRepresentationInformation call below replaces the container's
            // representation information.
            if (existingRep != null && !string.IsNullOrEmpty(existingRep.HiddenFields))
                repBuilder.AddHiddenFields(existingRep.HiddenFields);

            mergedTemplate.SetRepresentationInformation(repBuilder.Build());

            return DataActionResult.Succeeded(mergedTemplate);
        }

        /// <summary>
        /// Retrieves a single dataset for specified DataActionRequest.
        /// The DataActionRequest should contain a valid DataContainer with at least one field for identifier. E.g. for <see cref="DataActionRequest.Key"></see>.
        /// Use DataObjectBase.KeyField1 in advance of other possible Fields for identify a dataset
        /// </summary>
        /// <param name="request"></param>
        /// <returns></returns>
        public override DataActionResult<DataContainer> GetItem(DataActionRequest request)
        {
            // Only the first decoded key is used as the MerkmalID.
            string[] keys = DecodeKeys(request.Key);
            // Initialize connections and transactions
            try
            {
                // The manager is disposed when the block ends, including when an exception leaves
                // it.
                using (var helper = new ErfassungsManager(this.Mandant, this.Context))
                {
                    // A key that cannot be converted, or a missing first key, throws inside the
                    // try and so ends as NotFound.
                    int merkmalId = ConversionHelper.ToInt32(keys[0]);

                    Chargen.Entities.AnalysenMerkmaleItem merkmal = helper.GetAnalysenMerkmalItem(merkmalId);
                    // A returned item whose MerkmalID differs from the requested one is treated
                    // like a missing one. For example, requesting 7 and receiving an item with ID
                    // 0 raises error 25020.
                    if (merkmal == null || merkmal.MerkmalID != merkmalId)
                    {
                        throw new OfficeLineException(25020, string.Format(Properties.Resources.ErrAnalysenmerkmalMitMerkmalID_X0_NichtVorhanden, merkmalId));
                    }

                    Chargen.Entities.AnalysenMerkmaleItem merkmalItem = merkmal;
                    var result = DataContainers.AnalysenMerkmaleDataContainer.ToDataContainer(merkmalItem);
                    // The three false flags distinguish this read from the save path in Update,
                    // which passes true as the first flag.
                    RepresentationHelperAnalysenMerkmale.SetRepresentationInformation(result, merkmal, false, false, false);

                    return DataActionResult.Succeeded<DataContainer>(result);
                }
            }
            catch (Exception ex)
            {
                // Every exception is logged and reported as NotFound, so callers cannot tell a
                // missing record from any other failure.
                TraceLog.LogException(ex);
                return DataActionResult.NotFound<DataContainer>();
            }
        }

        /// <summary>
        /// Retrieves list of datasets for specified DataActionRequest.
        /// </summary>
        /// <param name="request"></param>
        /// <returns></returns>
        public override DataActionResult<DataContainerSet> GetList(DataActionRequest request)
        {
            throw new System.NotImplementedException("GetList");
        }

        /// <summary>
        /// Creates a dataset for specified DataActionRequest.
        /// </summary>
        /// <param name="request"></param>
        /// <returns></returns>
        public override DataActionResult<DataContainer> Create(DataActionRequest<DataContainer> request)
        {
            // Create and Update share one path; a new record is recognized inside Update by a
            // MerkmalID of zero.
            return this.Update(request);
        }

        /// <summary>
        /// Updates a dataset for specified DataActionRequest.
        /// </summary>
        /// <param name="request"></param>
        /// <returns></returns>
        public override DataActionResult<DataContainer> Update(DataActionRequest<DataContainer> request)
        {
            using (var helper = new ErfassungsManager(this.Mandant, this.Context))
            {
                // Messages from earlier use of the manager are cleared so only this save's
                // messages are reported.
                helper.InfoMessageList.Clear();
                // Zero here means the record has no ID yet and is being created.
                int merkmalID = ConversionHelper.ToInt32(request.Data[KeyField1]);

                var merkmaldc = new DataContainers.AnalysenMerkmaleDataContainer(request.Data);

                // On success the record is reloaded and returned; on failure a server error
                // carrying the manager's errors is returned.
                if (helper.UpdateAnalysenMerkmal(merkmaldc))
                {
                    var errors = new ApplicationStateInfo();
                    // Errors are copied before the reload so that later manager calls cannot
                    // change what is reported.
                    helper.Errors.CopyTo(errors);

                    // Update dataset content
                    if (merkmalID == 0)
                    {
                        // New merkmal was saved
                        if (merkmaldc.ContainsField(KeyField1))
                            merkmalID = Conversion.ToInt32(merkmaldc[KeyField1]);
                    }

                    Chargen.Entities.AnalysenMerkmaleItem merkmalItem = helper.GetAnalysenMerkmalItem(merkmalID);
                    // If the record cannot be reloaded, the request's own data is returned
                    // unchanged.
                    if (merkmalItem != null)
                    {
                        request.Data = DataContainers.AnalysenMerkmaleDataContainer.ToDataContainer(merkmalItem);
                        RepresentationHelperAnalysenMerkmale.SetRepresentationInformation((DataContainers.AnalysenMerkmaleDataContainer)request.Data, merkmalItem, true, false, false);
                    }

                    DataActionResult<DataContainer> result = DataActionResult.Succeeded(request.Data);
                    // Errors take precedence: info messages are reported only when no errors were
                    // recorded, even on a successful save.
                    if (errors.Count > 0)
                    {
                        result.Messages.Add(new DataActionResultMessage
                        {
                            // Error
                            Severity = DataActionResultMessageSeverity.Error,
                            Message = string.Format("Fehlermeldungen vorhanden. ({0})", errors.Count),
                            MessageCode = "SERVERERROR",
                            Detail = errors.GetDescriptionSummary(),
                            StackTrace = string.Empty
                        });
                    }
                    else if (helper.InfoMessageList.Count > 0)
                    {
                        result.Messages.Add(new DataActionResultMessage
                        {
                            // Info
                            Severity = DataActionResultMessageSeverity.Information,
                            Message = helper.GetInfoMessageSummary(),
                            MessageCode = string.Empty,
                            Detail = helper.GetInfoMessageSummary(),
                            StackTrace = string.Empty
                        });
                    }

                    return result;
                }
                else
                {
                    // The error summary becomes the exception message, and the individual errors
                    // and info messages are then appended to the result.
                    var exception = new ApplicationException(helper.Errors.GetDescriptionSummary());
                    var result = DataActionResult.ServerError<DataContainer>(exception.Message, exception);
                    RepresentationHelper.AppendErrorsToResult(result, helper.Errors, helper.InfoMessageList);
                    return result;
                }
            }
        }

        /// <summary>
        /// Deletes a dataset for specified DataActionRequest.
        /// </summary>
        /// <param name="request"></param>
        /// <returns></returns>
        public override DataActionResult Delete(DataActionRequest request)
        {
            string[] keys = DecodeKeys(request.Key);
            // Only the first decoded key is used, as in GetItem; a conversion failure throws here
            // because Delete has no try block.
            int merkmalID = ConversionHelper.ToInt32(keys[0]);

            // The delete runs on the Mandant's main device connection and transaction, not through
            // an ErfassungsManager.
            belnetor.RENROZO.Chargen.AnalyseMerkmalData.Delete(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), this.Mandant.Id, merkmalID);

            // Success is returned whenever the delete call completes without throwing.
            return DataActionResult.Succeeded();
        }

        /// <summary>
        /// Service Funtion
        /// </summary>
        /// <param name="request"></param>
        /// <returns></returns>
        public override DataServiceExecuteResponse Execute(DataServiceExecuteRequest request)
        {
            string resultMessage = string.Empty;
            try
            {
                DataContainer result;
                using (var manager = new ErfassungsManager(this.Mandant, this.Context))
                {
                    // The helper dispatches the requested method and may write a message into
                    // resultMessage through the ref parameter.
                    result = ErfassungsHelper.ExecuteAnalysenMerkmaleMethod(manager, request, ref resultMessage);
                }

                var response = DataServiceExecuteResponse.SuccessResponse(result);
                // Status and Messages are copied into locals because C# cannot pass properties by
                // ref; BuildResultMessages adjusts the locals, which are then written back to the
                // response.
                var status = response.Status;
                var messages = response.Messages;
                this.BuildResultMessages(result, false, true, resultMessage, ref status, ref messages);
                response.Status = status;
                response.Messages = messages;

                return response;
            }
            catch (Exception ex)
            {
                // Any exception, including one thrown while the manager is being disposed, becomes
                // an error response instead of propagating.
                return DataServiceExecuteResponse.ErrorResponse(ex);
            }
        }
    }
}
