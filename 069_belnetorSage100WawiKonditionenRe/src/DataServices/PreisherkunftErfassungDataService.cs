/*
 * Serves PreisherkunftErfassung through the real-time data service interface. It covers metadata
 * preparation, a template, reading one record by its Beleg key, saving and running custom methods.
 * Reading, saving and executing each open a PreisherkunftErfassungsManager for the current Mandant
 * and Context in a using block and convert results through PreisherkunftErfassungDataContainer.
 * Create forwards to Update, which returns the converted object plus warning or info messages
 * gathered by the manager. Inside their try blocks, GetItem, Update and Execute turn exceptions
 * into NotFound, ServerError or error responses.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.RealTimeData.Helper;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.SData;
using Renlarex.Shared.SData.Syndication;
using Renlarex.OfficeLine.Shared.RealTimeData;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Konditionen.RealTimeData.DataServices
{
    public class PreisherkunftErfassungDataService : DataServiceBase
    {
        /// <summary>
        /// Only KeyField1 is non-empty, so PrepareMetadata registers Beleg as the only primary key
        /// field.
        /// </summary>
        private const string KeyField1 = "Beleg";
        private const string KeyField2 = "";
        private const string KeyField3 = "";


        /// <summary>
        /// A primary key field is set only when its name is non-empty and the metadata contains a
        /// field of that name; if rawMetadata is not a DataStructure, nothing happens.
        /// </summary>
        public override void PrepareMetadata(DataObjectBase rawMetadata)
        {
            DataStructure dataService = rawMetadata as DataStructure;
            if (dataService != null)
            {
                if (!String.IsNullOrEmpty(KeyField1))
                {
                    var keyField1 = dataService.Fields.TryGetItem(KeyField1);
                    if (keyField1 != null)
                        dataService.PrimaryKeyField1 = KeyField1;
                }
                if (!String.IsNullOrEmpty(KeyField2))
                {
                    var keyField2 = dataService.Fields.TryGetItem(KeyField2);
                    if (keyField2 != null)
                        dataService.PrimaryKeyField2 = KeyField2;
                }
                if (!String.IsNullOrEmpty(KeyField3))
                {
                    var keyField3 = dataService.Fields.TryGetItem(KeyField3);
                    if (keyField3 != null)
                        dataService.PrimaryKeyField3 = KeyField3;
                }
            }
        }

        public override DataActionResult<DataContainer> GetTemplate(DataActionRequest request)
        {
            var template = new belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftErfassung();

            DataContainer dataContainer = new DataContainer();
            GetDefaultTemplate(dataContainer);
            // The builder starts from the service metadata, with hidden fields enabled.
            var representationInfoBuilder = DataServiceHelper.CreateRepresentationInformationBuilder(true, MetadataAsDataStructure, MetadataDataEditPart);

            //Convert to data container
            dataContainer = belnetor.Sage100.Wawi.Konditionen.RealTimeData.DataContainers.PreisherkunftErfassungDataContainer.ToDataContainer(template);

            //Update representation info
            var representationInformation = dataContainer.GetRepresentationInformation();
            // Without representation information, or with no hidden fields in it, only the
            // metadata's hidden fields end up in the result.
            if (representationInformation != null)
            {
                //Append hidden fields of model to hidden fields of metadata
                if (!string.IsNullOrEmpty(representationInformation.HiddenFields))
                    representationInfoBuilder.AddHiddenFields(representationInformation.HiddenFields);
            }
            // The built information replaces whatever representation information the converted
            // container carried.
            dataContainer.SetRepresentationInformation(representationInfoBuilder.Build());

            // Null KeyValue or VersionStamp becomes an empty string, so neither is null in the
            // returned template.
            if (dataContainer.KeyValue == null) dataContainer.KeyValue = String.Empty;
            if (dataContainer.VersionStamp == null) dataContainer.VersionStamp = String.Empty;

            return DataActionResult<DataContainer>.Succeeded(dataContainer);
        }

        public override DataActionResult<DataContainer> GetItem(DataActionRequest request)
        {
            // DecodeKeys runs outside the try block, so an error while decoding the key is not
            // turned into NotFound.
            var keys = DecodeKeys(request.Key);

            try
            {
                using (var mgr = new belnetor.Sage100.Wawi.Konditionen.RealTimeData.Helper.PreisherkunftErfassungsManager(Mandant, Context))
                {
                    // Only the first key part is used, as the Beleg value.
                    string belegSql = ConversionHelper.ToString(keys[0]);

                    // The returned record is whatever the manager builds for this Beleg through
                    // CreateDummyPreisherkunftErfassung.
                    var preisherkunftErfassung = mgr.CreateDummyPreisherkunftErfassung(belegSql);
                    var dc = belnetor.Sage100.Wawi.Konditionen.RealTimeData.DataContainers.PreisherkunftErfassungDataContainer.ToDataContainer(preisherkunftErfassung);
                    DataContainer dataContainer = dc;
                    return DataActionResult<DataContainer>.Succeeded(dataContainer);
                }
            }
            catch (Exception exp)
            {
                // Any failure, including a missing key part, is logged and reported as NotFound
                // rather than as a server error.
                TraceLog.LogException(exp);
                return DataActionResult<DataContainer>.NotFound();
            }
        }

        public override DataActionResult<DataContainerSet> GetList(DataActionRequest request)
        {
            throw new NotImplementedException("GetList");
        }

        public override DataActionResult<DataContainer> Create(DataActionRequest<DataContainer> request)
        {
            try
            {
                // Create and Update share one path; this catch applies only if Update throws
                // outside its own handler.
                return Update(request);
            }
            catch (Exception ex)
            {
                return DataActionResult<DataContainer>.ServerError(ex.Message, ex);
            }
        }

        public override DataActionResult<DataContainer> Update(DataActionRequest<DataContainer> request)
        {
            try
            {
                using (var bes = new belnetor.Sage100.Wawi.Konditionen.RealTimeData.Helper.PreisherkunftErfassungsManager(Mandant, this.Context))
                {
                    // Info messages are cleared first, so the ones reported below come only from
                    // this update.
                    bes.InfoMessageList.Clear();

                    belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftErfassung preisherkunft;
                    // Success comes from the return value, and the resulting object comes through
                    // the out parameter.
                    if (bes.UpdatePreisherkunft(request, out preisherkunft))
                    {
                        var errors = new ApplicationStateInfo();
                        // The errors are copied into a separate ApplicationStateInfo, and the
                        // warning below is built from that copy.
                        bes.Errors.CopyTo(errors);

                        // request.Data is overwritten with the container built from the updated
                        // object, and this is what the caller receives.
                        request.Data = belnetor.Sage100.Wawi.Konditionen.RealTimeData.DataContainers.PreisherkunftErfassungDataContainer.ToDataContainer(preisherkunft);

                        var returnObject = DataActionResult<DataContainer>.Succeeded(request.Data);

                        // Errors take priority: with 2 errors, the result carries one warning
                        // "Fehlermeldungen vorhanden. (2)" and no info messages; info messages are
                        // added, as one informational message, only when there are no errors.
                        if (errors.Count > 0)
                            returnObject.Messages.Add(new DataActionResultMessage
                            {
                                Severity = DataActionResultMessageSeverity.Warning,
                                Message = String.Format("Fehlermeldungen vorhanden. ({0})", errors.Count),
                                MessageCode = "SERVERERROR",
                                Detail = errors.GetDescriptionSummary(),
                                StackTrace = string.Empty//detailed message's stacktrace
                            });
                        else if (bes.InfoMessageList.Count > 0)
                            returnObject.Messages.Add(new DataActionResultMessage
                            {
                                Severity = DataActionResultMessageSeverity.Informational,
                                Message = bes.GetInfoMessageSummary(),
                                MessageCode = String.Empty,
                                Detail = bes.GetInfoMessageSummary(),
                                StackTrace = string.Empty//detailed message's stacktrace
                            });

                        return returnObject;
                    }
                    else
                    {
                        // On failure, the error summary becomes both the exception message and the
                        // ServerError message, and AppendErrorsToResult also attaches the errors
                        // and info messages to the result.
                        var ex = new ApplicationException(bes.Errors.GetDescriptionSummary());
                        var result = DataActionResult<DataContainer>.ServerError(ex.Message, ex);
                        RepresentationHelper.AppendErrorsToResult(result, bes.Errors, bes.InfoMessageList);
                        return result;
                    }
                }
            }
            catch (Exception ex)
            {
                return DataActionResult<DataContainer>.ServerError(ex.Message, ex);
            }
        }

        public override DataActionResult Delete(DataActionRequest request)
        {
            throw new NotImplementedException("Delete");
        }

        public override DataServiceExecuteResponse Execute(DataServiceExecuteRequest request)
        {
            var controlMessage = String.Empty;

            try
            {
                DataContainer returnContainer;
                using (var mgr = new belnetor.Sage100.Wawi.Konditionen.RealTimeData.Helper.PreisherkunftErfassungsManager(Mandant, Context))
                {
                    // The helper fills controlMessage by reference, and that value is then passed
                    // to BuildResultMessages.
                    returnContainer = belnetor.Sage100.Wawi.Konditionen.RealTimeData.Helper.PreisherkunftErfassungsHelper.ExecutePreisherkunftErfassungMethod(mgr, request, ref controlMessage);
                }

                // The manager is already disposed here, so the response is built only from the
                // returned container.
                var response = DataServiceExecuteResponse.SuccessResponse(returnContainer);
                // Status and Messages are copied into locals because properties cannot be passed
                // by ref, and they are written back after BuildResultMessages may have changed
                // them.
                var status = response.Status;
                var messages = response.Messages;
                BuildResultMessages(returnContainer, false, true, controlMessage, ref status, ref messages);
                response.Status = status;
                response.Messages = messages;

                return response;
            }
            catch (Exception ex)
            {
                // Any exception from the manager or the helper ends as an error response instead
                // of propagating.
                return DataServiceExecuteResponse.ErrorResponse(ex);
            }
        }
    }
}
