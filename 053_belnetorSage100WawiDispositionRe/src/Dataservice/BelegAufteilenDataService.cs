/*
 * Translates between the platform's generic DataContainer records and the typed
 * BelegAufteilenDataContainer with its list of positions, and passes client requests to a
 * BelegAufteilenManager. Execute is the working entry point: it fills a business object from the
 * incoming container with FillBo, runs the manager operation chosen by the method name, and writes
 * the result back into the same container with FillDto. Client flags and the record uuid make a
 * round trip through a ParameterBag on the business object, so they survive that conversion.
 * GetTemplate and GetItem return an unpopulated record, and the list and CRUD overrides return
 * success without reading or changing stored data.
 */
using System;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Diagnostics;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using belnetor.Sage100.Wawi.Disposition.RealTimeData.DataContainers;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Dataservice
{
    /// <summary>
    /// DataService für Belegaufteilen. Enthält die zugehörigen BO-Objekte.
    /// </summary>
    public class BelegAufteilenDataService : DataServiceBase
    {
        /// <summary>
        /// Names that PrepareMetadata looks up in the metadata field list; a name becomes a primary
        /// key only if a field with that name exists in the structure.
        /// </summary>
        private const string KeyField1 = "KeyField1";
        private const string KeyField2 = "KeyField2";
        private const string KeyField3 = "KeyField3";

        /// <summary>
        /// These tags are used as field names on the DataContainer and as keys in the ParameterBag,
        /// so one name links the two representations of each client flag.
        /// </summary>
        private const string UuidTag = "$uuid";
        private const string IsDirtyTag = "IsDirty";
        private const string IsSelectedTag = "IsSelected";
        private const string IsDeletedTag = "IsDeleted";
        private const string IsTemporarySavedTag = "IsTemporarySaved";

        /// <summary>
        /// Copies client state from the business object's bag onto the container, the reverse of
        /// ContainerToClientInfos. Every flag field is always written, so the container carries all
        /// three flags even when the bag lacks them.
        /// </summary>
        private static void ClientInfosToContainer(ParameterBag bag, DataContainer dto)
        {
            // A null bag is replaced by an empty one, so the record gets a new uuid and all flags
            // are set to false instead of failing.
            if (bag == null)
                bag = new ParameterBag();

            // A missing or empty uuid gets a fresh Guid, so every container leaving FillDto has a
            // non-empty UuidValue.
            if (bag.ExistParameter(UuidTag) && !string.IsNullOrEmpty(bag.StringValues[UuidTag]))
                dto.UuidValue = bag.StringValues[UuidTag];
            else
                dto.UuidValue = Guid.NewGuid().ToString();
            // Flags are stored in the bag as shorts; Convert.ToBoolean gives true for any non-zero
            // value, so 1 gives true and 0 gives false.
            if (bag.ExistParameter(IsDirtyTag))
                dto[IsDirtyTag] = Convert.ToBoolean(bag.ShortValues[IsDirtyTag]);
            else
                dto[IsDirtyTag] = false;

            if (bag.ExistParameter(IsTemporarySavedTag))
                dto[IsTemporarySavedTag] = Convert.ToBoolean(bag.ShortValues[IsTemporarySavedTag]);
            else
                dto[IsTemporarySavedTag] = false;
            if (bag.ExistParameter(IsSelectedTag))
                dto[IsSelectedTag] = Convert.ToBoolean(bag.ShortValues[IsSelectedTag]);
            else
                dto[IsSelectedTag] = false;
            // Only a true IsDeleted flag changes the state to Deleted; false or a missing flag
            // leaves the container's current state as it is.
            if (bag.ExistParameter(IsDeletedTag))
            {
                bool isDeleted = Convert.ToBoolean(bag.ShortValues[IsDeletedTag]);
                if (isDeleted)
                    dto.State = DataContainerState.Deleted;
            }

        }

        /// <summary>
        /// Builds a new bag from the container's uuid, its three flag fields and its Deleted state,
        /// and FillBo stores it on the business object so ClientInfosToContainer can restore them
        /// later. For example, IsDirty true becomes ShortValues["IsDirty"] = 1, and that returns as
        /// true in the outgoing container.
        /// </summary>
        private static ParameterBag ContainerToClientInfos(DataContainer dto)
        {
            ParameterBag bag = new ParameterBag();

            // The uuid is copied as given, which keeps the client's record identity across an
            // Execute call.
            bag.StringValues[UuidTag] = dto.UuidValue;

            //Ignorieren, wenn dirty-tag nicht enthalten ist
            bool isDirty = false;
            if (dto.ContainsField(BelegAufteilenDataService.IsDirtyTag))
                isDirty = Conversion.ToBoolean(dto[BelegAufteilenDataService.IsDirtyTag]);
            bag.ShortValues[BelegAufteilenDataService.IsDirtyTag] = Convert.ToInt16(isDirty);

            //Ignorieren, wenn tag nicht enthalten ist
            bool isTempSaved = false;
            if (dto.ContainsField(BelegAufteilenDataService.IsTemporarySavedTag))
                isTempSaved = Conversion.ToBoolean(dto[BelegAufteilenDataService.IsTemporarySavedTag]);
            bag.ShortValues[BelegAufteilenDataService.IsTemporarySavedTag] = Convert.ToInt16(isTempSaved);

            //Ignorieren, wenn tag nicht enthalten ist
            bool isSelected = false;
            if (dto.ContainsField(BelegAufteilenDataService.IsSelectedTag))
                isSelected = Conversion.ToBoolean(dto[BelegAufteilenDataService.IsSelectedTag]);
            bag.ShortValues[BelegAufteilenDataService.IsSelectedTag] = Convert.ToInt16(isSelected);

            // Deletion is read from the container state, not from a field, and stored as 1 or 0 in
            // the bag.
            bool isDeleted = (dto.State == DataContainerState.Deleted);
            bag.ShortValues[BelegAufteilenDataService.IsDeletedTag] = Convert.ToInt16(isDeleted);

            return bag;
        }

        /// <summary>
        /// Metadaten bereitstellen
        /// </summary>
        public override void PrepareMetadata(DataObjectBase rawMetadata)
        {
            // Metadata that is not a DataStructure is left untouched.
            DataStructure itemStructure = rawMetadata as DataStructure;
            if (itemStructure != null)
            {
                //KeyFields
                if (!string.IsNullOrEmpty(BelegAufteilenDataService.KeyField1))
                {
                    // TryGetItem is used so that a key field missing from the structure is skipped
                    // and does not become a primary key name.
                    DataFieldObjectBase keyField = itemStructure.Fields.TryGetItem(BelegAufteilenDataService.KeyField1);
                    if (keyField != null)
                    {
                        itemStructure.PrimaryKeyField1 = BelegAufteilenDataService.KeyField1;
                    }
                }
                if (!string.IsNullOrEmpty(BelegAufteilenDataService.KeyField2))
                {
                    DataFieldObjectBase keyField = itemStructure.Fields.TryGetItem(BelegAufteilenDataService.KeyField2);
                    if (keyField != null)
                    {
                        itemStructure.PrimaryKeyField2 = BelegAufteilenDataService.KeyField2;
                    }
                }
                if (!string.IsNullOrEmpty(BelegAufteilenDataService.KeyField3))
                {
                    DataFieldObjectBase keyField = itemStructure.Fields.TryGetItem(BelegAufteilenDataService.KeyField3);
                    if (keyField != null)
                    {
                        itemStructure.PrimaryKeyField3 = BelegAufteilenDataService.KeyField3;
                    }
                }
            }

        }

        /// <summary>
        /// Liefert einen leeren Vorlage-Datensatz.
        /// </summary>
        public override DataActionResult<DataContainer> GetTemplate(DataActionRequest request)
        {
            // Prepare DTO from BO object
            DataContainer dto = new DataContainer();
            // A freshly constructed business object supplies the default values, so the template
            // shows whatever the container class sets as defaults, with a new uuid and all flags
            // false.
            BelegAufteilenDataContainer bo = new BelegAufteilenDataContainer();
            FillDto(dto, bo);
            // Key and version stamp are cleared after filling so the template is not bound to any
            // stored record.
            dto.KeyValue = string.Empty;
            dto.VersionStamp = string.Empty;

            return DataActionResult.Succeeded<DataContainer>(dto);
        }

        /// <summary>
        /// Liefert einen leeren Datensatz.
        /// </summary>
        public override DataActionResult<DataContainer> GetItem(DataActionRequest request)
        {
            try
            {
                // The request key is decoded here, but the returned record is built from a new
                // business object just as in GetTemplate.
                string[] keyArr = DataServiceBase.DecodeKeys(request.Key);

                // Prepare DTO from BO object
                DataContainer dto = new DataContainer();
                BelegAufteilenDataContainer bo = new BelegAufteilenDataContainer();
                FillDto(dto, bo);

                return DataActionResult.Succeeded<DataContainer>(dto);
            }
            catch (Exception ex)
            {
                // The error is logged and then rethrown with a bare throw, which keeps the
                // original stack trace for the caller.
                TraceLog.LogError("Fehler bei BelegAufteilenDataService.GetItem: " + ex.Message);
                throw;
            }
        }
        

        /// <summary>
        /// Gibt eine DataContainerSet zurück.
        /// </summary>
        public override DataActionResult<DataContainerSet> GetList(DataActionRequest request)
        {
            // The list is always returned empty.
            DataContainerSet dtoSet = new DataContainerSet();
            return DataActionResult.Succeeded<DataContainerSet>(dtoSet);
        }

        /// <summary>
        /// Create and Update return the request data unchanged as a success; record changes are
        /// handled through Execute.
        /// </summary>
        public override DataActionResult<DataContainer> Create(DataActionRequest<DataContainer> request)
        {
            return DataActionResult.Succeeded<DataContainer>(request.Data);
        }

        public override DataActionResult<DataContainer> Update(DataActionRequest<DataContainer> request)
        {
            return DataActionResult.Succeeded<DataContainer>(request.Data);
        }

        /// <summary>
        /// Delete reports success without removing anything.
        /// </summary>
        public override DataActionResult Delete(DataActionRequest request)
        {
            return DataActionResult.Succeeded();
        }


        /// <summary>
        /// Dispatches on request.MethodName. The business object is always filled from request.Data
        /// before the manager is built, so every operation sees the client's current values and
        /// positions. An unknown method name runs no operation, and the data is still sent back
        /// through FillDto.
        /// </summary>
        public override DataServiceExecuteResponse Execute(DataServiceExecuteRequest request)
        {
            try
            {
                // Prepare BO object from DTO
                BelegAufteilenDataContainer bo = new BelegAufteilenDataContainer();
                // This must run before the manager is created, because the manager gets the filled
                // object in its constructor.
                FillBo(bo, request.Data);

                BelegAufteilenManager manager = new BelegAufteilenManager(Mandant, bo);
                TraceLog.LogVerbose("BelegAufteilenDataService.Execute " + request.MethodName);
                 
                switch (request.MethodName)
                {
                    case "OpenForm":
                        // RecordId 0 means the client did not set the record to open, so the call
                        // stops here instead of loading with an invalid id.
                        if (bo.RecordId == 0)
                            throw new ArgumentOutOfRangeException("RecordId", bo.RecordId, "Der interne Parameter RecordId wurde nicht gesetzt.");

                        // OpenForm replaces the business object with the one the manager loads, so
                        // the values sent by the client are discarded and the loaded values are
                        // returned.
                        bo = manager.GetItem();
                        break;

                    case "AfterInputPosLiefertermin":
                        // The position handlers change the passed object in place, and that object
                        // is then written back to the client.
                        manager.AfterInputLiefertermin(bo);
                        break;

                    case "AfterUpdatePosMengeBasis":
                        manager.AfterUpdatePosMengeBasis(bo);
                        break;

                    case "AfterUpdatePosMengeEK":
                        manager.AfterUpdatePosMengeEK(bo);
                        break;

                    case "DeletePositionen":
                        manager.DeletePositionen(bo);
                        break;

                    case "Execute":
                        // Prepare has to run before Execute; the results of the run, the number of
                        // documents and the session id, are then copied onto the object so the
                        // client receives them.
                        manager.Prepare();
                        manager.Execute();

                        bo.AnzahlBelege = manager.AnzahlBelege;
                        bo.SessionId = manager.SessionId;
                        break;
                }

                // Errors the manager collected do not throw. They are returned to the client as
                // Canceled with a summary message, and the response still counts as a success.
                if (manager.Errors.Count > 0)
                {
                    bo.Canceled = true;
                    bo.CanceledMessage = manager.Errors.GetDescriptionSummary();
                }

                // Prepare DTO from BO object
                FillDto(request.Data, bo);

                // The response carries request.Data itself, which FillDto has just overwritten,
                // not a new container.
                return DataServiceExecuteResponse.SuccessResponse(request.Data);
            }
            catch (Exception ex)
            {
                TraceLog.LogError("Fehler bei BelegAufteilenDataService.Execute: " + ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Wraps the main container mapping so that any mapping failure is logged under a fixed
        /// label and then rethrown.
        /// </summary>
        private static void FillDto(DataContainer dto, BelegAufteilenDataContainer bo)
        {
            try
            {
                FillDtoBelegAufteilen(dto, bo);
            }
            catch (Exception ex)
            {
                TraceLog.LogError("Fehler bei BelegAufteilenDataService.FillDto: " + ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Like FillDto, this wrapper only adds logging and rethrows unchanged.
        /// </summary>
        private static void FillBo(BelegAufteilenDataContainer bo, DataContainer dto)
        {
            try
            {
                FillBoBelegAufteilen(bo, dto);
            }
            catch (Exception ex)
            {
                TraceLog.LogError("Fehler bei BelegAufteilenDataService.FillBo: " + ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Überträgt die Werte des Business-Objekts in das Data-Transfer-Object.
        /// </summary>
        private static void FillDtoBelegAufteilen(DataContainer dto, BelegAufteilenDataContainer bo)
        {
            // Client flags and uuid are restored first, then all header fields are written, even
            // when their value is the default.
            ClientInfosToContainer(bo.Bag, dto);

            dto.Fill("RecordId", bo.RecordId);

            dto.Fill("Belegjahr", bo.Belegjahr);

            dto.Fill("Belegdatum", bo.Belegdatum);

            dto.Fill("Benutzer", bo.Benutzer);

            dto.Fill("Standort", bo.Standort);

            dto.Fill("Belegkennzeichen", bo.Belegkennzeichen);

            dto.Fill("Lieferant", bo.Lieferant);

            dto.Fill("LieferantMatchcode", bo.LieferantMatchcode);

            dto.Fill("Artikelnummer", bo.Artikelnummer);

            dto.Fill("ArtikelMatchcode", bo.ArtikelMatchcode);

            dto.Fill("AuspraegungID", bo.AuspraegungID);
            dto.Fill("AuspraegungText", bo.AuspraegungText);
            dto.Fill("LieferterminModus", bo.LieferterminModus);
            dto.Fill("Disponieren", bo.Disponieren);
            dto.Fill("DisponierenEK", bo.DisponierenEK);
            dto.Fill("DezimalstellenBasis", bo.DezimalstellenBasis);
            dto.Fill("DezimalstellenEK", bo.DezimalstellenEK);
            dto.Fill("UmrechnungsfaktorEK", bo.UmrechnungsfaktorEK);
            dto.Fill("UmrechnungsfaktorVPEK", bo.UmrechnungsfaktorVPEK);
            dto.Fill("Mindestbestellmenge", bo.Mindestbestellmenge);
            dto.Fill("Gebindemenge", bo.Gebindemenge);
            dto.Fill("AnzahlBelege", bo.AnzahlBelege);
            dto.Fill("SessionId", bo.SessionId);
            dto.Fill("Erfassungsart", bo.Erfassungsart);
            dto.Fill("Dispostapel", bo.Dispostapel);
            dto.Fill("GebindeFaktorBeruecksichtigen", bo.GebindeFaktorBeruecksichtigen);
            dto.Fill("MindestBestellMengeBeruecksichtigen", bo.MindestBestellMengeBeruecksichtigen);

            // Canceled and CanceledMessage carry manager errors to the client; Execute sets them
            // before this mapping runs.
            dto.Fill("Canceled", bo.Canceled);
            dto.Fill("CanceledMessage", bo.CanceledMessage);

            // Children
            DataContainerSet dtoPositionen = new DataContainerSet();
            // A null position list on the business object gives an empty Positionen child, so the
            // container always has one.
            if (bo.Positionen != null)
            {
                foreach (BelegAufteilenPosDataContainer boBelegAufteilenPos in bo.Positionen)
                {
                    DataContainer dtoBelegAufteilenPos = new DataContainer();
                    // Each position gets its own container and is mapped the same way as the
                    // header, including its own uuid and flags from its bag.
                    FillDtoBelegAufteilenPos(dtoBelegAufteilenPos, boBelegAufteilenPos);
                    dtoPositionen.Add(dtoBelegAufteilenPos);
                }
            }
            // The child set replaces the container's Positionen, so the list sent back reflects
            // only the business object's positions.
            dto.SetChild(dtoPositionen, "Positionen");

        }

        /// <summary>
        /// Überträgt die Werte des Data-Transfer-Objects in das Business-Objekt.
        /// </summary>
        private static void FillBoBelegAufteilen(BelegAufteilenDataContainer bo, DataContainer dto)
        {
            // The bag is rebuilt from the container every time, so flags the client sent take
            // effect for this request only.
            bo.Bag = ContainerToClientInfos(dto);

            // Each field is read only if the container has it, so missing fields keep the default
            // values of the new business object.
            if (dto.ContainsField("RecordId"))
                bo.RecordId = Conversion.ToInt32(dto["RecordId"]);

            if (dto.ContainsField("Belegjahr"))
                bo.Belegjahr = Conversion.ToInt16(dto["Belegjahr"]);

            if (dto.ContainsField("Belegdatum"))
                bo.Belegdatum = Conversion.ToDateTime(dto["Belegdatum"], false);

            if (dto.ContainsField("Benutzer"))
                bo.Benutzer = Conversion.ToString(dto["Benutzer"], false);

            if (dto.ContainsField("Standort"))
                bo.Standort = Conversion.ToString(dto["Standort"], false);

            if (dto.ContainsField("Belegkennzeichen"))
                bo.Belegkennzeichen = Conversion.ToString(dto["Belegkennzeichen"], false);

            if (dto.ContainsField("Lieferant"))
                bo.Lieferant = Conversion.ToString(dto["Lieferant"], false);

            if (dto.ContainsField("LieferantMatchcode"))
                bo.LieferantMatchcode = Conversion.ToString(dto["LieferantMatchcode"], false);

            if (dto.ContainsField("Artikelnummer"))
                bo.Artikelnummer = Conversion.ToString(dto["Artikelnummer"], false);

            if (dto.ContainsField("ArtikelMatchcode"))
                bo.ArtikelMatchcode = Conversion.ToString(dto["ArtikelMatchcode"], false);

            if (dto.ContainsField("AuspraegungID"))
                bo.AuspraegungID = Conversion.ToInt32(dto["AuspraegungID"]);

            if (dto.ContainsField("AuspraegungText"))
                bo.AuspraegungText = Conversion.ToString(dto["AuspraegungText"], false);

            // The stored short value is cast to the enum directly, so a number with no matching
            // member still passes as an enum value.
            if (dto.ContainsField("LieferterminModus"))
                bo.LieferterminModus = (Constants.MengenaufteilungLieferterminModus)Conversion.ToInt16(dto["LieferterminModus"]);

            // The false argument is passed to every decimal, string and date conversion in these
            // methods; integer and boolean conversions take only the value.
            if (dto.ContainsField("Disponieren"))
                bo.Disponieren = Conversion.ToDecimal(dto["Disponieren"], false);

            if (dto.ContainsField("DisponierenEK"))
                bo.DisponierenEK = Conversion.ToDecimal(dto["DisponierenEK"], false);

            if (dto.ContainsField("DezimalstellenBasis"))
                bo.DezimalstellenBasis = Conversion.ToInt32(dto["DezimalstellenBasis"]);

            if (dto.ContainsField("DezimalstellenEK"))
                bo.DezimalstellenEK = Conversion.ToInt32(dto["DezimalstellenEK"]);

            if (dto.ContainsField("UmrechnungsfaktorEK"))
                bo.UmrechnungsfaktorEK = Conversion.ToDecimal(dto["UmrechnungsfaktorEK"], false);

            if (dto.ContainsField("UmrechnungsfaktorVPEK"))
                bo.UmrechnungsfaktorVPEK = Conversion.ToDecimal(dto["UmrechnungsfaktorVPEK"], false);

            if (dto.ContainsField("Mindestbestellmenge"))
                bo.Mindestbestellmenge = Conversion.ToDecimal(dto["Mindestbestellmenge"], false);

            if (dto.ContainsField("Gebindemenge"))
                bo.Gebindemenge = Conversion.ToDecimal(dto["Gebindemenge"], false);

            if (dto.ContainsField("AnzahlBelege"))
                bo.AnzahlBelege = Conversion.ToInt32(dto["AnzahlBelege"]);

            if (dto.ContainsField("SessionId"))
                bo.SessionId = Conversion.ToInt32(dto["SessionId"]);

            if (dto.ContainsField("Erfassungsart"))
                bo.Erfassungsart = Conversion.ToInt16(dto["Erfassungsart"]);

            if (dto.ContainsField("Dispostapel"))
                bo.Dispostapel = Conversion.ToString(dto["Dispostapel"], false);

            if (dto.ContainsField("GebindeFaktorBeruecksichtigen"))
                bo.GebindeFaktorBeruecksichtigen = Conversion.ToBoolean(dto["GebindeFaktorBeruecksichtigen"]);

            if (dto.ContainsField("MindestBestellMengeBeruecksichtigen"))
                bo.MindestBestellMengeBeruecksichtigen = Conversion.ToBoolean(dto["MindestBestellMengeBeruecksichtigen"]);

            // Canceled and CanceledMessage are read back as well, so a cancellation from a
            // previous call stays on the object unless the client clears it; Execute sets them
            // again only when the manager reports errors.
            if (dto.ContainsField("Canceled"))
                bo.Canceled = Conversion.ToBoolean(dto["Canceled"]);

            if (dto.ContainsField("CanceledMessage"))
                bo.CanceledMessage = Conversion.ToString(dto["CanceledMessage"], false);

            // Children
            DataContainerSet dtoPositionen = (DataContainerSet)dto.GetChild("Positionen");
            if (dtoPositionen != null)
            {
                foreach (DataContainer dtoBelegAufteilenPos in dtoPositionen)
                {
                    BelegAufteilenPosDataContainer boBelegAufteilenPos = new BelegAufteilenPosDataContainer();
                    FillBoBelegAufteilenPos(boBelegAufteilenPos, dtoBelegAufteilenPos);
                    // Positions are appended in container order to the list the new business
                    // object already has.
                    bo.Positionen.Add(boBelegAufteilenPos);
                }
            }
        }

        /// <summary>
        /// Überträgt die Werte der Position aus dem Business-Objekt in das Data-Transfer-Object.
        /// </summary>
        private static void FillDtoBelegAufteilenPos(DataContainer dto, BelegAufteilenPosDataContainer bo)
        {
            // Positions carry their own uuid and flags, so a client can mark a single row as
            // selected or deleted.
            ClientInfosToContainer(bo.Bag, dto);

            // Unlike the other fields, the delivery date goes through ToNullableDateTime before it
            // is written into the container.
            dto.Fill("Liefertermin", Conversion.ToNullableDateTime(bo.Liefertermin, false));

            dto.Fill("MengeBasis", bo.MengeBasis);

            dto.Fill("MengeEK", bo.MengeEK);

            dto.Fill("UmrechnungsfaktorEK", bo.UmrechnungsfaktorEK);
            dto.Fill("UmrechnungsfaktorVPEK", bo.UmrechnungsfaktorVPEK);
            dto.Fill("Mindestbestellmenge", bo.Mindestbestellmenge);
            dto.Fill("Gebindemenge", bo.Gebindemenge);
            dto.Fill("DezimalstellenBasis", bo.DezimalstellenBasis);
            dto.Fill("DezimalstellenEK", bo.DezimalstellenEK);
        }

        /// <summary>
        /// Überträgt die Werte der Position aus dem Data-Transfer-Object in das Business-Objekt.
        /// </summary>
        private static void FillBoBelegAufteilenPos(BelegAufteilenPosDataContainer bo, DataContainer dto)
        {
            // Reverses FillDtoBelegAufteilenPos: the bag stores the row's uuid and flags, and each
            // field is copied only if present in the container.
            bo.Bag = ContainerToClientInfos(dto);

            // The incoming date is converted with ToDateTime, while the outgoing mapping writes it
            // through ToNullableDateTime.
            if (dto.ContainsField("Liefertermin"))
                bo.Liefertermin = Conversion.ToDateTime(dto["Liefertermin"], false);

            if (dto.ContainsField("MengeBasis"))
                bo.MengeBasis = Conversion.ToDecimal(dto["MengeBasis"], false);

            if (dto.ContainsField("MengeEK"))
                bo.MengeEK = Conversion.ToDecimal(dto["MengeEK"], false);

            // Conversion factors, order quantities and decimal places are kept on each row as well
            // as on the header, so the manager can work on a row with its own values.
            if (dto.ContainsField("UmrechnungsfaktorEK"))
                bo.UmrechnungsfaktorEK = Conversion.ToDecimal(dto["UmrechnungsfaktorEK"], false);

            if (dto.ContainsField("UmrechnungsfaktorVPEK"))
                bo.UmrechnungsfaktorVPEK = Conversion.ToDecimal(dto["UmrechnungsfaktorVPEK"], false);

            if (dto.ContainsField("Mindestbestellmenge"))
                bo.Mindestbestellmenge = Conversion.ToDecimal(dto["Mindestbestellmenge"], false);

            if (dto.ContainsField("Gebindemenge"))
                bo.Gebindemenge = Conversion.ToDecimal(dto["Gebindemenge"], false);

            if (dto.ContainsField("DezimalstellenBasis"))
                bo.DezimalstellenBasis = Conversion.ToInt32(dto["DezimalstellenBasis"]);

            if (dto.ContainsField("DezimalstellenEK"))
                bo.DezimalstellenEK = Conversion.ToInt32(dto["DezimalstellenEK"]);
        }
    }
}
