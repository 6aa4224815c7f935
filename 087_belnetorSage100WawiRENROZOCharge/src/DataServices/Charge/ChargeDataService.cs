/*
 * Handles the data service calls for a charge (batch) record, which is keyed by article, charge
 * and characteristic ID. The key parts come from metadata and are decoded in GetItem. Each read
 * and write opens its own ChargenManager for the current Mandant and Context and disposes it when
 * the call ends. The manager converts between the ChargeMainContainer entity and
 * ChargeMainDataContainer, loads and saves the record, and collects errors and info messages.
 * Create and Update share one save-then-reload path. Failures are caught and turned into NotFound,
 * ServerError or an error response instead of being thrown to the caller.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataContainers.Charge;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.RealTimeData.Helper;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.OfficeLine.Shared.Resources;
using Renlarex.OfficeLine.Shared.ResourcesExtern;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.MetadataExtensions;
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Tools;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;
using TraceLog = belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Helper.TraceLog;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataServices.Charge;

public class ChargeDataService : DataServiceBase
{
    /// <summary>
    /// Marks up to three primary key fields in the fixed order Artikel, Charge, AuspraegungID. Each
    /// is set only when the metadata actually contains that field, and metadata that is not a
    /// DataStructure is left unchanged. GetItem relies on this order when it reads the decoded key
    /// parts by index.
    /// </summary>
    public override void PrepareMetadata(DataObjectBase rawMetadata)
    {
        if (rawMetadata is DataStructure metadata)
        {
            if (!string.IsNullOrEmpty("Artikel"))
            {
                // TryGetItem yields null for a missing field, which leaves that key slot
                // unassigned.
                var field = metadata.Fields.TryGetItem("Artikel");
                if (field != null)
                {
                    metadata.PrimaryKeyField1 = "Artikel";
                }
            }
            if (!string.IsNullOrEmpty("Charge"))
            {
                var field = metadata.Fields.TryGetItem("Charge");
                if (field != null)
                {
                    metadata.PrimaryKeyField2 = "Charge";
                }
            }
            if (!string.IsNullOrEmpty("AuspraegungID"))
            {
                var field = metadata.Fields.TryGetItem("AuspraegungID");
                if (field != null)
                {
                    metadata.PrimaryKeyField3 = "AuspraegungID";
                }
            }
        }
    }

    public override DataActionResult<DataContainer> GetTemplate(DataActionRequest request)
    {
        TraceLog.Logger.Verbose("ChargeDataService: GetTemplate");
        // The template is built from a freshly constructed entity, so it carries that entity's
        // default values.
        DataContainer dc = ChargeMainDataContainer.ToDataContainer(Mandant, new ChargeMainContainer(Mandant));
        // Clearing the key and version stamp marks the container as a new record that has not been
        // stored yet.
        dc.KeyValue = string.Empty;
        dc.VersionStamp = string.Empty;
        var resultDc = dc as ChargeMainDataContainer;
        // Null is passed as the entity because a template has no stored charge behind it.
        ChargeRepresentationHelper.SetRepresentationInformation(null, resultDc, false, false);
        return DataActionResult.Succeeded((DataContainer)resultDc);
    }

    public override DataActionResult<DataContainer> GetItem(DataActionRequest request)
    {
        // The decoded parts are used by position: 0 is the article, 1 is the charge and 2 is the
        // characteristic ID, matching the key order set in PrepareMetadata.
        var entityKey = DecodeKeys(request.Key);

        TraceLog.Logger.Verbose($"ChargeDataService: GetItem (Key: {string.Join(":", entityKey)}");

        try
        {
            using (var manager = new ChargenManager(Mandant, Context))
            {
                var artikel = ConversionHelper.ToString(entityKey[0]);
                var charge = ConversionHelper.ToString(entityKey[1]);
                var auspraegungId = ConversionHelper.ToInt32(entityKey[2]);

                // The manager takes the arguments in a different order than the key holds them.
                // For example, key parts "A100", "CH-7" and "3" become GetCharge("A100", 3,
                // "CH-7", true).
                var chargeMainContainerItem = manager.GetCharge(artikel, auspraegungId, charge, true);

                if (chargeMainContainerItem == null)
                    return DataActionResult.NotFound<DataContainer>();

                var dataContainer = ChargeMainDataContainer.ToDataContainer(Mandant, chargeMainContainerItem);
                ChargeRepresentationHelper.SetRepresentationInformation(chargeMainContainerItem, dataContainer, false, false);
                return DataActionResult.Succeeded((DataContainer)dataContainer);
            }
        }
        catch (Exception ex)
        {
            TraceLog.LogException(ex);
            // Any exception, including a key with fewer than three parts or a non-numeric ID, is
            // logged and reported as NotFound rather than as a server error.
            return DataActionResult.NotFound<DataContainer>();
        }
    }

    public override DataActionResult<DataContainerSet> GetList(DataActionRequest request)
    {
        var result = new DataContainerSet();

        return DataActionResult.Succeeded(result);
    }

    /// <summary>
    /// Anlegen Charge.
    /// </summary>
    /// <remarks>Aus Performancegründen liefern wir nicht die gesamte Charge zurück.
    /// WICHTIG: Es können also nur die "Update"-Felder verwendet werden!</remarks>
    public override DataActionResult<DataContainer> Create(DataActionRequest<DataContainer> request)
    {
        try
        {
            using (var manager = new ChargenManager(Mandant, Context))
            {
                var chargecontainer = SaveOrUpdateChargeMainContainer(request, manager);

                var resultDc = ChargeMainDataContainer.ToDataContainer(Mandant, chargecontainer);
                ChargeRepresentationHelper.SetRepresentationInformation(chargecontainer, resultDc);
                // The rebuilt container replaces the request data, so the caller receives the
                // reloaded state.
                request.Data = resultDc;

                if (manager.Errors.Any())
                {
                    // Manager errors are raised as an exception so the catch below turns them into
                    // a ServerError result.
                    throw new ApplicationException(manager.Errors.GetDescriptionSummary());
                }

                TraceLog.LogVerbose("Methode 'Create' beendet.");
                var result = DataActionResult.Succeeded(request.Data);
                // Errors are empty when this line runs, so only the manager's info messages can
                // add anything here.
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

    /// <summary>
    /// Converts the request data to an entity, saves it and reloads it from storage, serving both
    /// Create and Update.
    /// </summary>
    private ChargeMainContainer SaveOrUpdateChargeMainContainer(DataActionRequest<DataContainer> request, ChargenManager manager)
    {
        //Charge anlegen
        var newChargeMainContainer = new ChargeMainDataContainer(request.Data);
        var chargecontainer = newChargeMainContainer.FromDataContainer(manager.Mandant);
        // Versuch, das Ergebnis des Anlegens direkt zurückzugeben funktioniert nicht, da Anwendungswissen im DataService genutzt werden muss.
        //Einfachste Möglichkeit zum Laden der aktuellen Daten.
        string keyValue;
        // The key values are captured before saving because chargecontainer is replaced by the
        // reloaded object afterwards.
        var artikel = chargecontainer.Artikel;
        var charge = chargecontainer.Charge;
        var auspraegungId = chargecontainer.AuspraegungId;

        // If saving fails, the converted but unsaved entity is returned; the caller then finds the
        // failure in manager.Errors.
        if (manager.Save(chargecontainer, true, out keyValue))
            chargecontainer = manager.GetCharge(artikel, auspraegungId, charge, true) ?? new ChargeMainContainer(Mandant);

        return chargecontainer;
    }

    public override DataServiceExecuteResponse Execute(DataServiceExecuteRequest request)
    {
        string keyValue = string.Empty;

        // Execute the method
        try
        {
            DataContainer resultContainer;
            IList<string> infoMessageList;
            ApplicationStateInfo errors;

            using (var manager = new ChargenManager(Mandant, Context))
            {
                // keyValue is passed by ref so that the executed method can set it; it is then
                // handed to BuildResultMessages.
                resultContainer = ChargenHelper.ExecuteMethod(manager, request, ref keyValue);

                // Errors and messages are copied out inside the using block so they are read
                // before the manager is disposed.
                errors = manager.Errors;
                infoMessageList = manager.InfoMessageList;
            }

            var response = DataServiceExecuteResponse.SuccessResponse(
                            resultContainer
                            );

            // Status and Messages are copied to locals because C# cannot pass properties by ref;
            // they are written back after BuildResultMessages.
            var responseStatus = response.Status;
            var responseMessages = response.Messages;

            BuildResultMessages(resultContainer, false, true, keyValue, ref responseStatus, ref responseMessages);
            response.Status = responseStatus;
            response.Messages = responseMessages;

            // And the errors returned by the manager
            if (errors.Any() || infoMessageList.Any())
                RepresentationHelper.AppendErrorsToResponse(response, errors, infoMessageList);

            return response;
        }
        catch (Exception ex)
        {
            // Unlike the other methods, exceptions here are returned as an error response without
            // being logged.
            return DataServiceExecuteResponse.ErrorResponse(ex);
        }
    }

    public override DataActionResult<DataContainer> Update(DataActionRequest<DataContainer> request)
    {
        try
        {
            using (var manager = new ChargenManager(Mandant, Context))
            {
                // This uses the same save-and-reload path as Create, so the same checks and the
                // same reduced result apply.
                var chargecontainer = SaveOrUpdateChargeMainContainer(request, manager);

                var resultDc = ChargeMainDataContainer.ToDataContainer(Mandant, chargecontainer);
                ChargeRepresentationHelper.SetRepresentationInformation(chargecontainer, resultDc);
                request.Data = resultDc;

                if (manager.Errors.Any())
                {
                    throw new ApplicationException(manager.Errors.GetDescriptionSummary());
                }

                TraceLog.LogVerbose("Methode 'Update' beendet.");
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
}
