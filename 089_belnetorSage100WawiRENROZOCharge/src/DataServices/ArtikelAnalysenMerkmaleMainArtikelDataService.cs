/*
 * Provides a real-time data service for the analysis attribute header of an article variant, keyed
 * by Artikelnummer and AuspraegungID. GetTemplate builds a container from an empty item, and
 * GetItem loads the item through an ErfassungsManager. Update saves through the manager and
 * reloads the item. If the previously selected attribute's ratings no longer match, Update
 * restores them before returning. Execute passes requests to ErfassungsHelper; each operation uses
 * its own manager in a using block.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.Representation;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Shared.Inspector;
using Renlarex.OfficeLine.Shared.Representation;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using Renlarex.Shared.SData;
using Renlarex.Shared.SData.Syndication;
using Renlarex.Core.Tools;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataServices
{
    public class ArtikelAnalysenMerkmaleMainArtikelDataService : DataServiceBase
    {
        /// <summary>
        /// The key is composite: article number first, variant id second, in the order DecodeKeys
        /// returns them in GetItem.
        /// </summary>
        private const string KeyField1 = "Artikelnummer";
        private const string KeyField2 = "AuspraegungID";
        private const string KeyField3 = "";

        /// <summary>
        /// Sets primary keys 1 and 2 only when the metadata structure holds fields named
        /// Artikelnummer and AuspraegungID; the empty third key is skipped.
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
            var item = new ArtikelAnalysenMerkmaleMainArtikelItem();
            DataContainer container;
            container = new DataContainer();
            GetDefaultTemplate(container);

            // The builder starts from the service's metadata; hidden fields from the item
            // container are merged in before the built information replaces the container's own.
            var representationInformationBuilder = DataServiceHelper.CreateRepresentationInformationBuilder(true, MetadataAsDataStructure, MetadataDataEditPart);
            container = ArtikelAnalysenMerkmaleMainArtikelDataContainer.ToDataContainer(Mandant, item);

            var containerRepInfo = container.GetRepresentationInformation();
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
                    // The first key is used as the article number string and the second as the
                    // integer variant id; if reading, converting or loading throws, the exception
                    // is logged and NotFound is returned.
                    var artikelNummer = keys[0].ToString();
                    var auspraegungID = keys[1].ToInt32();
                    // When no stored item exists, an empty item is converted, so the caller gets
                    // Succeeded with default values.
                    var item = manager.GetArtikelAnalysenMerkmaleMainArtikelItem(artikelNummer, auspraegungID) ?? new ArtikelAnalysenMerkmaleMainArtikelItem();
                    var container = ArtikelAnalysenMerkmaleMainArtikelDataContainer.ToDataContainer(Mandant, item);
                    RepresentationHelperArtikelAnalysenMerkmale.SetRepresentationInformation(container, item, true, false, false);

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
                // Info messages are cleared first, so the summary attached later reflects only
                // this update.
                manager.InfoMessageList.Clear();
                // Both key values are read before saving, so the item can be reloaded under the
                // same key afterwards.
                var artikelNummer = request.Data[KeyField1].ToString();
                var auspraegungID = request.Data[KeyField2].ToInt32();
                var container = new ArtikelAnalysenMerkmaleMainArtikelDataContainer(request.Data);
                // Set by the manager during the update to the id of the attribute that was
                // selected before saving.
                int merkmalIdSelectedOld;

                if (manager.UpdateArtikelAnalysenMerkmaleMain(container, out merkmalIdSelectedOld))
                {
                    var errors = new ApplicationStateInfo();
                    // Copies the errors right after the update and before the reload; this copy
                    // decides which message is attached.
                    manager.Errors.CopyTo(errors);
                    var item = manager.GetArtikelAnalysenMerkmaleMainArtikelItem(artikelNummer, auspraegungID);
                    if (item != null)
                    {
                        // The ratings are rebuilt only when an earlier selection exists and the
                        // reloaded ratings are empty or include another attribute. Example: old id
                        // 5 with ratings for 5 and 7 is rebuilt, old id 5 with ratings only for 5
                        // is kept, and old id 0 is never rebuilt.
                        if(merkmalIdSelectedOld > 0 && (!item.SelectedMerkmalBewertungen.Any() || item.SelectedMerkmalBewertungen.Any( p => p.MerkmalID != merkmalIdSelectedOld)))
                        {
                            // The list is cleared so ratings of other attributes do not remain
                            // when the helper sets the selection for merkmalIdSelectedOld.
                            item.SelectedMerkmalBewertungen.Clear();
                            ErfassungsHelper.SetSelectedMerkmalBewertungen(item, merkmalIdSelectedOld);
                        }

                        // The container is built after the rating fix-up, so the response reflects
                        // the restored selection; if the reload returns null, the incoming data is
                        // returned as it came.
                        request.Data = ArtikelAnalysenMerkmaleMainArtikelDataContainer.ToDataContainer(Mandant, item);
                        RepresentationHelperArtikelAnalysenMerkmale.SetRepresentationInformation((ArtikelAnalysenMerkmaleMainArtikelDataContainer)request.Data, item, true, false, false);
                    }
                    var result = DataActionResult<DataContainer>.Succeeded(request.Data);
                    // Errors take precedence: with three errors the message reads "Fehlermeldungen
                    // vorhanden. (3)" with their summary as detail, and info messages are only
                    // added when there are no errors.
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
                // The manager is disposed before the response is built, so the response relies
                // only on resultData and errorMessage.
                using (var manager = new ErfassungsManager(Mandant, Context))
                {
                    resultData = ErfassungsHelper.ExecuteMainArtikelAnalysenmerkmaleMethod(manager, request, ref errorMessage);
                }

                var result = DataServiceExecuteResponse.SuccessResponse(resultData);
                // Status and Messages go through locals because C# cannot pass properties by ref;
                // BuildResultMessages adjusts them using errorMessage, and they are written back.
                var status = result.Status;
                var messages = result.Messages;
                BuildResultMessages(resultData, false, true, errorMessage, ref status, ref messages);
                result.Status = status;
                result.Messages = messages;

                return result;
            }
            catch (Exception exc)
            {
                // Any exception from the helper or from building the messages is returned as an
                // error response.
                return DataServiceExecuteResponse.ErrorResponse(exc);
            }
        }

    }
}
