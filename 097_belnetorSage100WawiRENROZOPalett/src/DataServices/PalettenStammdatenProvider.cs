/*
 * Serves palette master data to the real-time data layer. Each operation that touches data opens a
 * PalettenStammdatenHandler for the current Mandant inside a using block, so the handler is
 * disposed before the result object is built. PrepareMetadata marks the named key fields as
 * primary keys when the structure contains them. GetItem, Update and Execute turn the handler's
 * output into result objects and let BuildResultMessages fill in status and messages. Update falls
 * back on GetItem to reload the stored record when a concurrency conflict occurs.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.RealTimeData.DataServices;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.OfficeLine.Shared.RealTimeData;
using System;
using Renlarex.Shared.RealTimeData.Common.Exceptions;
using belnetor.Sage100.RealTimeData;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using Renlarex.OfficeLine.Data;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataServices
{
    /// <summary>
    /// Mandant, Context and BuildResultMessages are inherited from the base class chain, and each
    /// handler below is constructed with Mandant.
    /// </summary>
    public class PalettenStammdatenProvider : DataServiceBase
    {
        /// <summary>
        /// PrepareMetadata checks these field names, in order, for the first, second and third
        /// primary key slots of a DataStructure.
        /// </summary>
        private const string KeyField1 = "PAL_Versandeinheit";
        private const string KeyField2 = "PAL_Belegjahr";
        private const string KeyField3 = "";

        public override void PrepareMetadata(DataObjectBase rawMetadata)
        {
            if (rawMetadata is DataStructure dataStructure)
            {
                // A null from TryGetItem means the structure lacks the field, so a key slot is set
                // only for a field that exists. The same variable is reused for each later lookup.
                DataFieldObjectBase keyfield1 = dataStructure.Fields.TryGetItem(KeyField1);

                if (keyfield1 != null)
                {
                    dataStructure.PrimaryKeyField1 = KeyField1;
                }

                if (!String.IsNullOrEmpty(KeyField2))
                {
                    keyfield1 = dataStructure.Fields.TryGetItem(KeyField2);

                    if (keyfield1 != null)
                    {
                        dataStructure.PrimaryKeyField2 = KeyField2;
                    }
                }

                if (!String.IsNullOrEmpty(KeyField3))
                {
                    keyfield1 = dataStructure.Fields.TryGetItem(KeyField3);

                    if (keyfield1 != null)
                    {
                        dataStructure.PrimaryKeyField3 = KeyField3;
                    }
                }
            }
        }

        public override DataActionResult<DataContainer> GetTemplate(DataActionRequest request)
        {
            return DataServiceHelper.CreateSuccessResponse(new DataContainer());
        }

        public override DataActionResult<DataContainer> GetItem(DataActionRequest request)
        {
            // The first decoded key is read as a 64-bit integer and the second as a 16-bit
            // integer. The request key must hold at least two parts, or the indexing at the Load
            // call throws, and only OfficeLineException is caught below.
            var keys = DecodeKeys(request.Key);

            try
            {
                using (PalettenStammdatenHandler handler = new PalettenStammdatenHandler(Mandant))
                {
                    DataContainer item = handler.Load(keys[0].ToInt64(), keys[1].ToInt16());

                    if (item != null)
                    {
                        var itemSuccess = DataServiceHelper.CreateSuccessResponse(item);
                        // Status and Messages are copied into locals because BuildResultMessages
                        // takes them by ref and properties cannot be passed that way. They are
                        // written back right after the call.
                        var status = itemSuccess.Status;
                        var messages = itemSuccess.Messages;
                        this.BuildResultMessages(item, false, false, string.Empty, ref status, ref messages);
                        itemSuccess.Status = status;
                        itemSuccess.Messages = messages;

                        // correct error code
                        if (itemSuccess.Status == DataActionResultStatus.UnprocessableEntity)
                        {
                            // If BuildResultMessages set UnprocessableEntity, the status is turned
                            // into Ok, so a loaded item is still reported as a success even when
                            // messages were added.
                            itemSuccess.Status = DataActionResultStatus.Ok;
                        }

                        return itemSuccess;
                    }

                    // A null from Load means no record matched the decoded keys.
                    return DataActionResult.NotFound<DataContainer>();
                }
            }
            catch (OfficeLineException ole)
            {
                // An OfficeLineException from the handler becomes a validation failure that
                // carries only the exception message.
                return DataActionResult.ValidationFailed<DataContainer>(ole.Message, String.Empty, String.Empty);
            }
        }

        public override DataActionResult<DataContainerSet> GetList(DataActionRequest request)
        {
            return DataActionResult.Succeeded<DataContainerSet>(new DataContainerSet());
        }

        public override DataActionResult<DataContainer> Create(DataActionRequest<DataContainer> request)
        {
            throw new NotImplementedException();
        }

        public override DataActionResult<DataContainer> Update(DataActionRequest<DataContainer> request)
        {
            // The handler fills both flags and errorlist through ref parameters, and they steer
            // which result is built afterwards.
            bool exists = false;
            bool Migrated = false;

            try
            {
                string errorlist = string.Empty;
                DataContainer item;
                using (PalettenStammdatenHandler handler = new PalettenStammdatenHandler(Mandant))
                {
                    item = handler.Update(request.Data, request.VersionStamp, ref exists, ref Migrated, ref errorlist);
                }

                if (exists)
                {
                    return DataActionResult.NotFound<DataContainer>();
                }

                var itemSuccess = DataServiceHelper.CreateSuccessResponse(item);
                var status = itemSuccess.Status;
                var messages = itemSuccess.Messages;
                // For a migrated record warnings are never ignored, so they are always reported;
                // the status from BuildResultMessages is then replaced with Ok.
                if (Migrated)
                {
                    this.BuildResultMessages(item, false, false, errorlist, ref status, ref messages);
                    status = DataActionResultStatus.Ok;
                }
                else
                {
                    // For a record that was not migrated, the caller's IgnoreWarnings choice is
                    // passed through and the status from BuildResultMessages is kept.
                    this.BuildResultMessages(item, request.IgnoreWarnings, false, errorlist, ref status, ref messages);
                }

                itemSuccess.Status = status;
                itemSuccess.Messages = messages;

                return itemSuccess;
            }
            catch (OfficeLineException ole)
            {
                return DataActionResult.ValidationFailed<DataContainer>(ole.Message, string.Empty, string.Empty);
            }
            catch (ConcurrencyException concurrencyException)
            {
                TraceLog.LogError(concurrencyException.Message);
                // On a concurrency conflict, the item is reloaded through GetItem using this
                // request's key, and its data is returned with the Concurrency result.
                return DataActionResult.Concurrency(GetItem(request).Data);
            }
        }

        public override DataActionResult Delete(DataActionRequest request)
        {
            return DataActionResult.Succeeded();
        }

        public override DataServiceExecuteResponse Execute(DataServiceExecuteRequest request)
        {
            string errorlist = string.Empty;
            try
            {
                DataContainer response;
                using (PalettenStammdatenHandler handler = new PalettenStammdatenHandler(Mandant))
                {
                    // The handler receives the request, the error list and the inherited Context,
                    // and it returns the container placed in the response.
                    response = handler.ExecuteMethod(request, errorlist, base.Context);
                }

                var res = new DataServiceExecuteResponse { Data = response };

                var status = res.Status;
                var messages = res.Messages;
                this.BuildResultMessages(response, false, true, errorlist, ref status, ref messages);
                res.Status = status;
                res.Messages = messages;
                return res;
            }
            catch (CommandExecutionException cee)
            {
                TraceLog.Logger.Error(cee.Message + " " + cee.StackTrace);
                return DataServiceExecuteResponse.ErrorResponse(cee);
            }
            catch (Exception ex)
            {
                TraceLog.Logger.Error(ex.Message + " " + ex.StackTrace);
                return DataServiceExecuteResponse.ErrorResponse(ex);
            }
        }
    }
}
