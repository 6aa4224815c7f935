/*
 * Serves the analysis characteristics of an article's main batch as a data service, keyed by the
 * strings Artikelnummer and Charge plus the integer AuspraegungID. PrepareMetadata registers these
 * three key fields on the metadata structure. GetTemplate and GetItem turn an entity into a
 * container with representation information. Update stores a posted container and answers with the
 * record as reloaded afterwards, and Execute passes named actions to ErfassungsHelper. GetItem,
 * Update and Execute each create their own ErfassungsManager in a using block and dispose of it
 * before returning.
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
	/// Artikel-Charge Analysen-Merkmale (Pflege der Hauptcharge)
	/// </summary>
	public class ChargenAnalysenMainChargeDataService : DataServiceBase
	{

		//
		// PrimaryKeys
		// 
		private const string KeyField1 = "Artikelnummer";
        private const string KeyField2 = "Charge";
        private const string KeyField3 = "AuspraegungID";



		/// <summary>
		/// Preparation
		/// </summary>
		public override void PrepareMetadata(DataObjectBase rawMetadata)
		{
			// A metadata object that is not a DataStructure casts to null, and then no key field
			// is registered.
			DataStructure structure = rawMetadata as DataStructure;
			if (structure != null)
			{
				if (!string.IsNullOrEmpty(KeyField1))
				{
					// Each of the three keys is registered only if a field of that name exists in
					// the structure, so slots for absent fields stay as they were.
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
		/// Builds the template from a new, blank entity. Hidden fields reported by the entity
		/// container are added to a builder created from this service's metadata, and the built
		/// result replaces the container's representation information.
		/// </summary>
		public override DataActionResult<DataContainer> GetTemplate(DataActionRequest request)
		{
            belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ChargenAnalysenMainChargeItem item = new belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ChargenAnalysenMainChargeItem();

			DataContainer container = new DataContainer();
			GetDefaultTemplate(container);

			RepresentationInformationBuilder builder = DataServiceHelper.CreateRepresentationInformationBuilder(true, MetadataAsDataStructure, MetadataDataEditPart);

			container = ChargenAnalysenMainChargeDataContainer.ToDataContainer(Mandant, item);

			// The hidden fields are merged only when representation information exists and its
			// hidden-field list is non-empty.
			RepresentationInformation info = container.GetRepresentationInformation();
			if (info != null)
				if (!string.IsNullOrEmpty(info.HiddenFields))
					builder.AddHiddenFields(info.HiddenFields);
			container.SetRepresentationInformation(builder.Build());

			return DataActionResult<DataContainer>.Succeeded(container);
		}

        /// <summary>
        /// Reads the keys in the order Artikelnummer, Charge, AuspraegungID. Any exception in the
        /// try block, such as a key array with fewer than three parts, is logged and answered with
        /// NotFound.
        /// </summary>
        public override DataActionResult<DataContainer> GetItem(DataActionRequest request)
        {
            string[] keys = DecodeKeys(request.Key);
            try
            {
                using (belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.ErfassungsManager manager = new belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.ErfassungsManager(this.Mandant, this.Context))
                {
                    string key1 = ConversionHelper.ToString(keys[0]);
                    string key2 = ConversionHelper.ToString(keys[1]);
                    int key3 = ConversionHelper.ToInt32(keys[2]);

                    // A missing record is replaced by a blank entity, so the call still succeeds
                    // and returns an empty container.
                    belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities.ChargenAnalysenMainChargeItem item = manager.GetChargenAnalysenMainChargeItem(key1, key2, key3) ?? new ChargenAnalysenMainChargeItem();
                    belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers.ChargenAnalysenMainChargeDataContainer container = DataContainers.ChargenAnalysenMainChargeDataContainer.ToDataContainer(this.Mandant, item);
                    // The first representation flag is false here, whereas Update passes true when
                    // it rebuilds the container after saving.
                    RepresentationHelperChargenAnalysen.SetRepresentationInformation(container, item, false, false, false);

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
		/// Stores the posted fields and, on success, answers with the reloaded record. No exception
		/// is caught here, so failures in the conversions or in the manager reach the caller.
		/// </summary>
		public override DataActionResult<DataContainer> Update(DataActionRequest<DataContainer> request)
		{
			using (belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.ErfassungsManager manager = new belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.ErfassungsManager(this.Mandant, this.Context))
			{
				// Clearing first keeps the information summary limited to the messages raised by
				// this update.
				manager.InfoMessageList.Clear();

                // The keys are read before saving so the record can be reloaded with them; the
                // reload passes them as artikelnummer, charge, auspraegungID, the same order
                // GetItem uses.
                string artikelnummer = ConversionHelper.ToString(request.Data[KeyField1]);
                int auspraegungID = ConversionHelper.ToInt32(request.Data[KeyField3]);
                string charge = ConversionHelper.ToString(request.Data[KeyField2]);

                ChargenAnalysenMainChargeDataContainer container = new ChargenAnalysenMainChargeDataContainer(request.Data);
                if (manager.UpdateChargenAnalysenMain(container))
                {
                    ApplicationStateInfo info = new ApplicationStateInfo();
                    // Errors are gathered even after a successful save and, if there are any, are
                    // reported as an Error message on a result whose status stays Succeeded.
                    manager.Errors.CopyTo(info);

                    ChargenAnalysenMainChargeItem item = manager.GetChargenAnalysenMainChargeItem(artikelnummer, charge, auspraegungID);
                    // When the reload returns null, the posted container is returned unchanged.
                    if (item != null)
                    {
                        request.Data = (DataContainer)ChargenAnalysenMainChargeDataContainer.ToDataContainer(this.Mandant, item);
                        RepresentationHelperChargenAnalysen.SetRepresentationInformation((ChargenAnalysenMainChargeDataContainer)request.Data, item, true, false, false);
                    }

                    DataActionResult<DataContainer> result = DataActionResult<DataContainer>.Succeeded(request.Data);
                    // With, say, three copied errors, the message reads "Fehlermeldungen
                    // vorhanden. (3)" and no information message is added; the information summary
                    // appears only when no error was copied.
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
                    // A failed save yields a server error carrying the error summary, and
                    // AppendErrorsToResult adds the individual errors and information messages to
                    // it.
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
		/// Executes a named action with a fresh manager that is disposed before the response is
		/// built. huid is handed to the helper by ref and then passed into BuildResultMessages. Any
		/// exception becomes an error response instead of propagating.
		/// </summary>
		public override DataServiceExecuteResponse Execute(DataServiceExecuteRequest request)
		{
            string huid = string.Empty;

			try
			{
				DataContainer result;
				using (belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.ErfassungsManager ErfManager = new belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.ErfassungsManager(this.Mandant, this.Context))
				{
                    result = ErfassungsHelper.ExecuteMainChargenAnalysenMethod(ErfManager, request, ref huid);
				}

                DataServiceExecuteResponse response = DataServiceExecuteResponse.SuccessResponse(result);

                DataActionResultStatus status = response.Status;
                DataActionResultMessages messages = response.Messages;

                // status and messages are local copies handed in by ref; their new values are
                // copied back into the response afterwards.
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
