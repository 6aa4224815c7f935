/*
 * Acts as the data service for label-printing jobs, translating between the platform's generic
 * DataContainer objects and BelegerfassungEtikettendruckItem business objects and delegating all
 * loading, saving and grouping to a BelegerfassungEtikettendruckManager built per call from the
 * current Mandant. Execute first maps request data into an item, then dispatches on the method
 * name and maps whatever item results back into a fresh container. GetItem and GetTemplate instead
 * decode a three-part key (ConnId, DruckjobId, Username) and ask the manager for a stored item or
 * a template. PrepareMetadata registers those same three field names as primary key fields 1 to 3.
 * The private Fill methods convert the header plus two position lists, the regular positions and
 * the Config positions, both through one per-position mapping.
 */
using belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataContainers;
using Renlarex.Core.Data;
using Renlarex.Core.Shared;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using Renlarex.Shared.RealTimeData.Core;
using System;
using Logging = belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataServices;
public class BelegerfassungEtikettendruckDataService
        : DataServiceBase
{
    #region Members
    /// <summary>
    /// These three names are shared by PrepareMetadata, which declares them as primary key fields 1
    /// to 3, and by the header mappers, which read and write the key fields under them, so renaming
    /// one changes both the metadata key and the container field.
    /// </summary>
    private const string KeyField1 = "ConnId";
    private const string KeyField2 = "DruckjobId";
    private const string KeyField3 = "Username";
    #endregion

    /// <inherit />
    public override DataServiceExecuteResponse Execute(DataServiceExecuteRequest request)
    {
        Logging.TraceLog.LogVerbose("BEGIN BelegerfassungEtikettendruckDataService.Execute Method: "
                            + request.MethodName);
        // FillBo copies the header fields and both position lists from request.Data into this new
        // item before dispatch; the save and group branches pass this populated item to the
        // manager, while the load branch discards it and replaces it entirely.
        var boInput = new BelegerfassungEtikettendruckItem();
        var boEditCommand = new BelegerfassungEtikettendruckManager(Mandant);
        var boOutput = new DataContainer();
        FillBo(boInput, request.Data);
        // A method name matching no case leaves boInput as the item built from the request data,
        // so the response echoes the input back through FillDto.
        switch (request.MethodName)
        {
            case "DataServiceExecuteLoadForm":
                // The load form sends its key parts as named parameters PrimaryKeyValue1 to
                // PrimaryKeyValue3, and the first two are converted to integers.
                var connId = request.NamedParameters.TryGetItem("PrimaryKeyValue1").Value.ToInt32();
                var mandant = request.NamedParameters.TryGetItem("PrimaryKeyValue2").Value.ToInt32();
                var username = ConversionHelper.ToString(request.NamedParameters.TryGetItem("PrimaryKeyValue3").Value);
                 // The user name passed is the logged-in user from Mandant.Benutzer.Name, and the
                 // argument order matches the GetItem(Username, ConnId, DruckjobId) call used by
                 // the GetItem method below.
                 boInput = boEditCommand.GetItem(Mandant.Benutzer.Name,connId,mandant);
                break;
            case "DataServiceExecuteSaveForm":
                // Save receives the item whose Canceled flag FillBo reset to false; the item it
                // returns is what gets mapped back, so any Canceled or CanceledMessage the manager
                // sets reaches the client.
                boInput = boEditCommand.Save(boInput);
                break;
            case "DataServiceExecuteGroupItems":
                // Grouping works on the item built from request data, including its Config
                // position list filled by FillBoEtikettendruck.
                boInput = boEditCommand.GetItemConfigGrouped(boInput);
                break;
        }
        var dto = new DataContainer();
        FillDto(dto, boInput);
        return DataServiceExecuteResponse.SuccessResponse(dto);
    }
    /// <inherit />
    public override DataActionResult<DataContainer> GetItem(DataActionRequest request)
    {
        // Key parts are used by index in the order ConnId, DruckjobId, Username, the same order
        // PrepareMetadata assigns to KeyField1 to KeyField3; reading and converting them happens
        // inside the try, so a failure there is logged and reported as a server error.
        var KeyValues = DecodeKeys(request.Key);
        var dto = new DataContainer();
        var boEditCommand = new BelegerfassungEtikettendruckManager(Mandant);
       
        
        try
        {
            var ConnId = KeyValues[0].ToInt32();
            var DruckjobId = KeyValues[1].ToInt32();
            var Username = ConversionHelper.ToString(KeyValues[2]);
            var boEditItem = boEditCommand.GetItem(Username,ConnId,DruckjobId);
            FillDto(dto, boEditItem);
            return DataActionResult.Succeeded(dto);
        }
        catch (DataNotFoundException ex)
        {
            // A DataNotFoundException from the manager becomes a NotFound result, while any other
            // exception is returned as a ServerError carrying the exception.
            Logging.TraceLog.LogException(ex);
            return DataActionResult.NotFound<DataContainer>();
        }
        catch (Exception ex)
        {
            Logging.TraceLog.LogException(ex);
            return DataActionResult.ServerError<DataContainer>(ex);
        }
    }
    /// <inherit />
    public override DataActionResult<DataContainerSet> GetList(DataActionRequest request)
    {
        return new DataActionResult<DataContainerSet>();
    }
    /// <inherit />
    public override DataActionResult<DataContainer> GetTemplate(DataActionRequest request)
    {
        // Unlike GetItem, no try/catch surrounds the key decoding or the manager call, so a
        // malformed key or a manager failure propagates out of this method.
        var KeyValues = DecodeKeys(request.Key);
        var dto = new DataContainer();
        var boEditCommand = new BelegerfassungEtikettendruckManager(Mandant);
        var ConnId = KeyValues[0].ToInt32();
        var DruckjobId = KeyValues[1].ToInt32();
        var Username = ConversionHelper.ToString(KeyValues[2]);

        var boEditItem = boEditCommand.GetTemplate(Username,ConnId,DruckjobId);
        FillDto(dto, boEditItem);
        // Clearing the key value and version stamp after FillDto overrides whatever the template
        // item carried; the UuidValue stays set, because FillDto generates one when it is empty.
        dto.KeyValue = string.Empty;
        dto.VersionStamp = string.Empty;
        return DataActionResult.Succeeded(dto);
    }
    /// <inherit />
    public override void PrepareMetadata(Renlarex.Shared.RealTimeData.Common.DataObjectBase rawMetadata)
    {
        // Metadata that is not a DataStructure is left unchanged.
        var meta = rawMetadata as DataStructure;
        if (meta != null)
        {
            if (!string.IsNullOrEmpty(KeyField1))
            {
                // Each primary key slot is assigned only when the structure actually has a field
                // of that name, so a structure lacking, for example, Username keeps its existing
                // PrimaryKeyField3.
                var keyField1 = meta.Fields.TryGetItem(KeyField1);
                if (keyField1 != null)
                {
                    meta.PrimaryKeyField1 = KeyField1;
                }
            }
            if (!string.IsNullOrEmpty(KeyField2))
            {
                var keyField2 = meta.Fields.TryGetItem(KeyField2);
                if (keyField2 != null)
                {
                    meta.PrimaryKeyField2 = KeyField2;
                }
            }
            if (!string.IsNullOrEmpty(KeyField3))
            {
                var keyField3 = meta.Fields.TryGetItem(KeyField3);
                if (keyField3 != null)
                {
                    meta.PrimaryKeyField3 = KeyField3;
                }
            }
        }
    }


    private static void FillDto(DataContainer dto, BelegerfassungEtikettendruckItem bo)
    {
        FillDtoEtikettendruck(dto, bo);
    }
    private static void FillBo(BelegerfassungEtikettendruckItem bo, DataContainer dto)
    {
        FillBoEtikettendruck(bo, dto);
    }
    private static void FillDtoEtikettendruck(DataContainer dto, BelegerfassungEtikettendruckItem bo)
    {
        dto.KeyValue = bo.KeyValue;
        // A missing UuidValue is generated and also written back onto the business object, so
        // mapping the same item again yields the same Uuid.
        if (string.IsNullOrEmpty(bo.UuidValue))
        {
            bo.UuidValue = Guid.NewGuid().ToString();
        }
        dto.UuidValue = bo.UuidValue;
        dto.VersionStamp = bo.VersionStamp;
        // Key fields are written under the constant names so that they line up with the primary
        // key fields declared in PrepareMetadata.
        dto.Fill(KeyField3, bo.UserName);
        dto.Fill(KeyField1, bo.ConnId);
        dto.Fill(KeyField2, bo.DruckjobId);

        dto.Fill("Canceled", bo.Canceled);
        dto.Fill("CanceledMessage", bo.CanceledMessage);
        // Both child sets are always attached, even when the source list is null, so the client
        // receives an empty set rather than a missing child.
        var detail = new DataContainerSet();
        if (bo.BelegerfassungEtikettendruckPositionen != null)
        {
            foreach (var item in bo.BelegerfassungEtikettendruckPositionen)
            {
                var detailDto = new DataContainer();
                FillDtoMenuEtikettendruckPositionen(detailDto, item);
                detail.Add(detailDto);
            }
        }
        dto.SetChild(detail, "BelegerfassungEtikettendruckPositionen");

        var detailConfig = new DataContainerSet();
        if (bo.BelegerfassungEtikettendruckPositionenConfig != null)
        {
            foreach (var item in bo.BelegerfassungEtikettendruckPositionenConfig)
            {
                var detailDto = new DataContainer();
                // Config positions use the same per-position mapping as the regular positions, so
                // both sets carry the identical field layout.
                FillDtoMenuEtikettendruckPositionen(detailDto, item);
                detailConfig.Add(detailDto);
            }
        }
        dto.SetChild(detailConfig, "BelegerfassungEtikettendruckPositionenConfig");
    }
    private static void FillDtoMenuEtikettendruckPositionen(DataContainer dto, BelegerfassungEtikettendruckPositionItem bo)
    {
        dto.KeyValue = bo.KeyValue;
        // The same Uuid rule applies per position: an empty value is generated once and then kept
        // on the position item.
        if (string.IsNullOrEmpty(bo.UuidValue)) { bo.UuidValue = Guid.NewGuid().ToString(); }
        dto.UuidValue = bo.UuidValue;
        dto.VersionStamp = bo.VersionStamp;
        dto.Fill("PosNummer", bo.PosNummer);
        dto.Fill("Artikelnummer", bo.Artikelnummer);
        dto.Fill("AuspraegungId", bo.AuspraegungId);
        dto.Fill("Matchcode", bo.Matchcode);
        dto.Fill("AuspraegungText", bo.AuspraegungText);
        dto.Fill("Menge", bo.Menge);
        dto.Fill("Mengeneinheit", bo.Mengeneinheit);
        dto.Fill("Mengenart", bo.Mengenart);
        dto.Fill("Faktor", bo.Faktor);
        dto.Fill("Anzahl", bo.Anzahl);
        dto.Fill("Standardanzahl", bo.Standardanzahl);
        dto.Fill("ChargeSerienNr", bo.ChargeSerienNr);
        dto.Fill("ChargeSerienNrModus", bo.ChargeSerienNrModus);
        dto.Fill("ChargeSerienNrModusText", bo.ChargeSerienNrModusText);
        dto.Fill("Verfallsdatum", bo.Verfallsdatum);
        dto.Fill("DruckjobSubId", bo.DruckjobSubId);
        dto.Fill("Drucker", bo.Drucker);
        dto.Fill("Bericht", bo.Bericht);
    }
    private static void FillBoEtikettendruck(BelegerfassungEtikettendruckItem bo, DataContainer dto)
    {
        // Identity values are copied unconditionally, so an empty KeyValue in the container
        // overwrites the item's value.
        bo.KeyValue = dto.KeyValue;
        bo.UuidValue = dto.UuidValue;
        bo.VersionStamp = dto.VersionStamp;
        // The cancel state is reset on every inbound mapping, so a flag returned in an earlier
        // response is not carried back in; only the manager sets it again.
        bo.Canceled = false;
        bo.CanceledMessage = string.Empty;
        // Header fields are assigned only when the container holds them, so absent fields keep the
        // item's defaults.
        if (dto.ContainsField(KeyField3)) bo.UserName = dto[KeyField3].ToString(true);
        if (dto.ContainsField(KeyField1)) bo.ConnId = dto[KeyField1].ToInt32();
        if (dto.ContainsField(KeyField2)) bo.DruckjobId = dto[KeyField2].ToInt32();
        // Rows are appended with Add and no null check, so the item must already have initialized
        // both position lists, whereas FillDto tolerates null lists.
        var detail = dto.GetChild("BelegerfassungEtikettendruckPositionen") as DataContainerSet;
        if (detail != null)
        {
            foreach (DataContainer row in detail)
            {
                var MenuEtikettendruckPositionenContainer = new BelegerfassungEtikettendruckPositionItem();
                FillBoMenuEtikettendruckPositionen(MenuEtikettendruckPositionenContainer, row);
                bo.BelegerfassungEtikettendruckPositionen.Add(MenuEtikettendruckPositionenContainer);
            }
        }
        var detailConfig = dto.GetChild("BelegerfassungEtikettendruckPositionenConfig") as DataContainerSet;
        if (detailConfig != null)
        {
            foreach (DataContainer row in detailConfig)
            {
                var MenuEtikettendruckPositionenContainer = new BelegerfassungEtikettendruckPositionItem();
                FillBoMenuEtikettendruckPositionen(MenuEtikettendruckPositionenContainer, row);
                bo.BelegerfassungEtikettendruckPositionenConfig.Add(MenuEtikettendruckPositionenContainer);
            }
        }
    }
    private static void FillBoMenuEtikettendruckPositionen(BelegerfassungEtikettendruckPositionItem bo, DataContainer dto)
    {
        bo.KeyValue = dto.KeyValue;
        bo.UuidValue = dto.UuidValue;
        // Every position field is assigned only when the row contains it, so a partial row leaves
        // the remaining properties at the defaults of a new
        // BelegerfassungEtikettendruckPositionItem.
        if (dto.ContainsField("PosNummer")) bo.PosNummer = dto["PosNummer"].ToString(false);
        if (dto.ContainsField("Artikelnummer")) bo.Artikelnummer = dto["Artikelnummer"].ToString(false);
        if (dto.ContainsField("AuspraegungId")) bo.AuspraegungId = dto["AuspraegungId"].ToInt32();
        if (dto.ContainsField("Matchcode")) bo.Matchcode = dto["Matchcode"].ToString(false);
        if (dto.ContainsField("AuspraegungText")) bo.AuspraegungText = dto["AuspraegungText"].ToString(false);
        if (dto.ContainsField("Menge")) bo.Menge = dto["Menge"].ToDecimal(false);
        if (dto.ContainsField("Mengeneinheit")) bo.Mengeneinheit = dto["Mengeneinheit"].ToString(false);
        if (dto.ContainsField("Mengenart")) bo.Mengenart = dto["Mengenart"].ToInt32();
        if (dto.ContainsField("Faktor")) bo.Faktor = dto["Faktor"].ToDecimal(false);
        if (dto.ContainsField("Anzahl")) bo.Anzahl = dto["Anzahl"].ToInt32();
        if (dto.ContainsField("Standardanzahl")) bo.Standardanzahl = dto["Standardanzahl"].ToInt32();
        if (dto.ContainsField("ChargeSerienNr")) bo.ChargeSerienNr = dto["ChargeSerienNr"].ToString(false);
        if (dto.ContainsField("ChargeSerienNrModus")) bo.ChargeSerienNrModus = dto["ChargeSerienNrModus"].ToInt16();
        if (dto.ContainsField("ChargeSerienNrModusText")) bo.ChargeSerienNrModusText = dto["ChargeSerienNrModusText"].ToString(false);
        if (dto.ContainsField("Verfallsdatum")) bo.Verfallsdatum = dto["Verfallsdatum"].ToDateTime(false);
        if (dto.ContainsField("DruckjobSubId")) bo.DruckjobSubId = dto["DruckjobSubId"].ToInt32();
        if (dto.ContainsField("Drucker")) bo.Drucker = dto["Drucker"].ToString(true);
        if (dto.ContainsField("Bericht")) bo.Bericht = dto["Bericht"].ToString(true);

    }
}
