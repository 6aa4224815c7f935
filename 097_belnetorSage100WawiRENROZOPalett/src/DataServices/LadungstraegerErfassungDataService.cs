/*
 * Backs a dialog as a real-time data service by translating between the generic DataContainer used
 * on the wire and a LadungstraegerErfassungDataContainer used by LadungstraegerErfassungManager.
 * Each request goes the same way: FillBo copies the posted data into a fresh business container, a
 * manager built for the current Mandant acts on it, and FillDto turns the result back into a
 * DataContainer. Execute picks the manager call by method name: open, close, or validate after
 * input. Create and Update both end in CloseDialog, while Delete and GetList return results
 * without touching the manager. In both conversion directions the header's Kennzeichen decides
 * whether the six position lists carry any rows, while the Verleihbestand list is always passed
 * through.
 */
using System;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Contracts;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataServices
{
    /// <summary>
    /// Holds no instance state of its own, so every method builds its own containers and manager,
    /// and nothing carries over between requests except what the client posts back.
    /// </summary>
    public class LadungstraegerErfassungDataService : DataServiceBase
    {
        #region constants

        /// <summary>
        /// Header field names used as primary keys in PrepareMetadata and as field names during
        /// conversion. KeyField5 (Kennzeichen) is also the key field of every detail structure and
        /// is written into each position and Verleihbestand row.
        /// </summary>
        private const string KeyField1 = "BelID";
        private const string KeyField2 = "Erfassungsart";
        private const string KeyField3 = "Kto";
        private const string KeyField4 = "LadungstraegerErfassungJson";
        private const string KeyField5 = "Kennzeichen";

        #endregion

        #region DataContract functions

        /// <summary>
        /// Create takes exactly the same path as Update: the posted container is closed through the
        /// manager, and the resulting state is returned. No separate insert happens here.
        /// </summary>
        public override DataActionResult<DataContainer> Create(DataActionRequest<DataContainer> request)
        {
            TraceLog.LogVerbose("LadungstraegerErfassungDataService.Create");
            var boContainer = new LadungstraegerErfassungDataContainer();
            var dtoContainer = new DataContainer();
            FillBo(boContainer, request.Data);
            var manager = new LadungstraegerErfassungManager(Mandant);
            // CloseDialog receives the container exactly as FillBo built it. That means position
            // lists were already dropped if the header Kennzeichen was blank.
            manager.CloseDialog(boContainer);
            FillDto(dtoContainer, boContainer);
            return DataActionResult.Succeeded(dtoContainer);
        }

        /// <summary>
        /// Only logs and reports success. Nothing is removed.
        /// </summary>
        public override DataActionResult Delete(DataActionRequest request)
        {
            TraceLog.LogVerbose("LadungstraegerErfassungDataService.Delete");
            return DataActionResult.Succeeded();
        }

        /// <summary>
        /// Dispatches dialog events by request.MethodName. Any exception thrown inside the try,
        /// including one from reading a named parameter, is logged together with the method name
        /// and returned as an error response instead of being rethrown.
        /// </summary>
        public override DataServiceExecuteResponse Execute(DataServiceExecuteRequest request)
        {
            TraceLog.LogVerbose("LadungstraegerErfassungDataService.Execute");
            try
            {
                var manager = new LadungstraegerErfassungManager(Mandant);
                var boContainer = new LadungstraegerErfassungDataContainer();
                var dtoContainer = new DataContainer();
                // The posted data is converted before the switch, so the close and validate calls
                // work on what the client currently shows. The open call replaces this container
                // with the manager's result.
                FillBo(boContainer, request.Data);
                switch (request.MethodName)
                {
                    case "LadungstraegerErfassungOpenDialog":
                        // The five named parameters follow the key order: document ID as Int32,
                        // then capture type as Int16 cast to the Erfassungsart enum, then account,
                        // JSON and Kennzeichen as strings.
                        var belid = request.NamedParameters.TryGetItem("PrimaryKeyValue1").Value.ToInt32();
                        var erfassungsart = (Erfassungsart)request.NamedParameters.TryGetItem("PrimaryKeyValue2").Value.ToInt16();
                        var kunde = request.NamedParameters.TryGetItem("PrimaryKeyValue3").Value.ToString();
                        var json = request.NamedParameters.TryGetItem("PrimaryKeyValue4").Value.ToString();
                        var kennzeichen = request.NamedParameters.TryGetItem("PrimaryKeyValue5").Value.ToString();

                        // The arguments are passed with kennzeichen before json, which differs
                        // from the parameter numbering (4 is json, 5 is kennzeichen). Keep this
                        // order when editing either side.
                        boContainer = manager.GetItem(boContainer, belid, erfassungsart, kunde, kennzeichen, json);
                        break;
                    case "LadungstraegerErfassungCloseDialog":
                        manager.CloseDialog(boContainer);
                        break;
                    case "LadungstraegerErfassungAfterInputLadungstraeger":
                        manager.ValidateLadungstraeger(boContainer);
                        break;
                    case "LadungstraegerErfassungAfterInputLagentrenner":
                        manager.ValidateLagentrenner(boContainer);
                        break;
                }
                // A MethodName that matches no case falls through the switch. The posted data then
                // comes back converted twice, with no manager call in between.
                FillDto(dtoContainer, boContainer);
                return DataServiceExecuteResponse.SuccessResponse(dtoContainer);
            }
            catch (Exception ex)
            {
                // The method name is included so the log shows which dialog event failed.
                TraceLog.LogError($"ERROR LadungstraegerErfassungDataService.Execute.{request.MethodName} {ex.Message}");
                return DataServiceExecuteResponse.ErrorResponse(ex);
            }
        }

        /// <summary>
        /// Builds the container straight from the decoded key without calling the manager, so only
        /// the key fields are set and all position lists stay empty. The first four key parts are
        /// read in this order: document ID, capture type, account, then the JSON.
        /// </summary>
        public override DataActionResult<DataContainer> GetItem(DataActionRequest request)
        {
            TraceLog.LogVerbose("LadungstraegerErfassungDataService.GetItem");
            // DecodeKeys runs before the try, so an exception it throws leaves this method instead
            // of becoming a ServerError result. Indexing keys[0] to keys[3] inside the try does
            // fall under the catch.
            var keys = DecodeKeys(request.Key);
            var dtoContainer = new DataContainer();
            try
            {
                // Kennzeichen is not read from the key here, so position lists stay empty when
                // FillDto runs. UuidValue is also unset, so FillDto assigns a new Guid.
                var boContainer = new LadungstraegerErfassungDataContainer
                {
                    BelID = keys[0].ToInt32(),
                    Erfassungsart = keys[1].ToInt16(),
                    Kto = ConversionHelper.ToString(keys[2]),
                    LadungstraegerErfassungJson = ConversionHelper.ToString(keys[3]),
                };
                FillDto(dtoContainer, boContainer);
                return DataActionResult.Succeeded(dtoContainer);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                return DataActionResult.ServerError<DataContainer>(ex);
            }
        }

        /// <summary>
        /// Returns a newly constructed result without filling it with any containers.
        /// </summary>
        public override DataActionResult<DataContainerSet> GetList(DataActionRequest request)
        {
            var result = new DataActionResult<DataContainerSet>();
            return result;
        }

        /// <summary>
        /// Identical to Create: the posted state is handed to CloseDialog and echoed back after
        /// conversion.
        /// </summary>
        public override DataActionResult<DataContainer> Update(DataActionRequest<DataContainer> request)
        {
            TraceLog.LogVerbose("LadungstraegerErfassungDataService.Update");
            var boContainer = new LadungstraegerErfassungDataContainer();
            var dtoContainer = new DataContainer();
            FillBo(boContainer, request.Data);
            var manager = new LadungstraegerErfassungManager(Mandant);
            manager.CloseDialog(boContainer);
            FillDto(dtoContainer, boContainer);
            return DataActionResult.Succeeded(dtoContainer);
        }

        #endregion

        #region public override void PrepareMetadata(DataObjectBase rawMetadata)

        /// <param name="rawMetadata">Metadata</param>
        public override void PrepareMetadata(DataObjectBase rawMetadata)
        {
            // Metadata of any other type, or null, is left untouched.
            var metadata = rawMetadata as DataStructure;
            if (metadata != null)
            {
                // Each key name is assigned to its PrimaryKeyField slot only if the structure
                // actually declares that field, so a structure without, for example, Kto keeps
                // whatever PrimaryKeyField3 it already had.
                if (!string.IsNullOrEmpty(KeyField1))
                {
                    var field = metadata.Fields.TryGetItem(KeyField1);
                    if (field != null)
                    {
                        metadata.PrimaryKeyField1 = KeyField1;
                    }
                }
                if (!string.IsNullOrEmpty(KeyField2))
                {
                    var field = metadata.Fields.TryGetItem(KeyField2);
                    if (field != null)
                    {
                        metadata.PrimaryKeyField2 = KeyField2;
                    }
                }
                if (!string.IsNullOrEmpty(KeyField3))
                {
                    var field = metadata.Fields.TryGetItem(KeyField3);
                    if (field != null)
                    {
                        metadata.PrimaryKeyField3 = KeyField3;
                    }
                }
                if (!string.IsNullOrEmpty(KeyField4))
                {
                    var field = metadata.Fields.TryGetItem(KeyField4);
                    if (field != null)
                    {
                        metadata.PrimaryKeyField4 = KeyField4;
                    }
                }
                if (!string.IsNullOrEmpty(KeyField5))
                {
                    var field = metadata.Fields.TryGetItem(KeyField5);
                    if (field != null)
                    {
                        metadata.PrimaryKeyField5 = KeyField5;
                    }
                }
                // Every detail structure that has a Kennzeichen field gets it as its first primary
                // key, which matches the Kennzeichen value written into each Verleihbestand and
                // position row.
                if (metadata.DetailDataStructures != null)
                {
                    foreach (DataStructure detailState in metadata.DetailDataStructures)
                    {
                        var field = detailState.Fields.TryGetItem(KeyField5);
                        if (field != null)
                        {
                            detailState.PrimaryKeyField1 = KeyField5;
                        }
                    }
                }
            }
        }

        #endregion

        #region private static void

        /// <param name="dto">dto</param>
        /// <param name="bo">bo</param>
        private static void FillDto(DataContainer dto, LadungstraegerErfassungDataContainer bo)
        {
            FillDtoLadungstraegerErfassung(dto, bo);
        }

        /// <param name="bo">bo</param>
        /// <param name="dto">dto</param>
        private static void FillBo(LadungstraegerErfassungDataContainer bo, DataContainer dto)
        {
            FillBoLadungstraegerErfassung(bo, dto);
        }

        #endregion

        #region LadungstraegerErfassung //transform function for LadungstraegerErfassungDataContainer

        /// <param name="dto">dto</param>
        /// <param name="bo">bo</param>
        private static void FillDtoLadungstraegerErfassung(DataContainer dto, LadungstraegerErfassungDataContainer bo)
        {
            // Key and version are copied as they are. The UUID is created on demand instead.
            dto.KeyValue = bo.KeyValue;
            if (string.IsNullOrEmpty(bo.UuidValue))
            {
                // The new Guid is written back into bo, not only into dto. A later FillDto on the
                // same bo therefore sends the same UuidValue rather than a fresh one.
                bo.UuidValue = Guid.NewGuid().ToString();
            }
            dto.UuidValue = bo.UuidValue;
            dto.VersionStamp = bo.VersionStamp;

            // Header fields are written under the same names that FillBoLadungstraegerErfassung
            // reads, so a container passes through a client round trip with these values
            // preserved.
            dto.Fill(KeyField4, bo.LadungstraegerErfassungJson);
            dto.Fill("LadungstraegerErfassungLoadJson", bo.LadungstraegerErfassungLoadJson);
            dto.Fill(KeyField1, bo.BelID);
            dto.Fill(KeyField2, bo.Erfassungsart);
            dto.Fill(KeyField5, bo.Kennzeichen);
            dto.Fill("Wirkung", bo.Wirkung);
            dto.Fill(KeyField3, bo.Kto);
            dto.Fill("Kunde", bo.Kunde);
            dto.Fill("KundeMatchcode", bo.KundeMatchcode);
            dto.Fill("Lieferant", bo.Lieferant);
            dto.Fill("LieferantMatchcode", bo.LieferantMatchcode);
            dto.Fill("Canceled", bo.Canceled);
            dto.Fill("CanceledMessage", bo.CanceledMessage);

            // Verleihbestand rows are converted without the Kennzeichen check that the other six
            // lists use, so they appear even when the header Kennzeichen is blank.
            var LadungstraegerVerleihbestand = new DataContainerSet();
            if (bo.LadungstraegerVerleihbestand != null)
            {
                foreach (LadungstraegerErfassungVerleihbestandDataContainer LadungstraegerVerleihbestand_element in bo.LadungstraegerVerleihbestand)
                {
                    var LadungstraegerVerleihbestand_dto = new DataContainer();
                    FillDtoLadungstraegerErfassungVerleihbestand(LadungstraegerVerleihbestand_dto, LadungstraegerVerleihbestand_element);
                    LadungstraegerVerleihbestand.Add(LadungstraegerVerleihbestand_dto);
                }
            }
            var LadungstraegerAutomatisch = new DataContainerSet();
            if (bo.LadungstraegerAutomatisch != null)
            {
                foreach (LadungstraegerErfassungPositionDataContainer LadungstraegerAutomatisch_element in bo.LadungstraegerAutomatisch)
                {
                    // The check is on the header's Kennzeichen, not the row's, so a list is either
                    // sent whole or sent empty. For example, with bo.Kennzeichen = " " and three
                    // Zugang rows, LadungstraegerZugang goes out as an empty set. The same rule
                    // repeats for the next five lists.
                    if (string.IsNullOrWhiteSpace(bo.Kennzeichen))
                    {
                        continue;
                    }
                    var LadungstraegerAutomatisch_dto = new DataContainer();
                    FillDtoLadungstraegerErfassungPositionen(LadungstraegerAutomatisch_dto, LadungstraegerAutomatisch_element);
                    LadungstraegerAutomatisch.Add(LadungstraegerAutomatisch_dto);
                }
            }
            var LadungstraegerAbgang = new DataContainerSet();
            if (bo.LadungstraegerAbgang != null)
            {
                foreach (LadungstraegerErfassungPositionDataContainer LadungstraegerAbgang_element in bo.LadungstraegerAbgang)
                {
                    if (string.IsNullOrWhiteSpace(bo.Kennzeichen))
                    {
                        continue;
                    }
                    var LadungstraegerAbgang_dto = new DataContainer();
                    FillDtoLadungstraegerErfassungPositionen(LadungstraegerAbgang_dto, LadungstraegerAbgang_element);
                    LadungstraegerAbgang.Add(LadungstraegerAbgang_dto);
                }
            }
            var LadungstraegerZugang = new DataContainerSet();
            if (bo.LadungstraegerZugang != null)
            {
                foreach (LadungstraegerErfassungPositionDataContainer LadungstraegerZugang_element in bo.LadungstraegerZugang)
                {
                    if (string.IsNullOrWhiteSpace(bo.Kennzeichen))
                    {
                        continue;
                    }
                    var LadungstraegerZugang_dto = new DataContainer();
                    FillDtoLadungstraegerErfassungPositionen(LadungstraegerZugang_dto, LadungstraegerZugang_element);
                    LadungstraegerZugang.Add(LadungstraegerZugang_dto);
                }
            }
            var LagentrennerAutomatisch = new DataContainerSet();
            if (bo.LagentrennerAutomatisch != null)
            {
                foreach (LadungstraegerErfassungPositionDataContainer LagentrennerAutomatisch_element in bo.LagentrennerAutomatisch)
                {
                    if (string.IsNullOrWhiteSpace(bo.Kennzeichen))
                    {
                        continue;
                    }
                    var LagentrennerAutomatisch_dto = new DataContainer();
                    FillDtoLadungstraegerErfassungPositionen(LagentrennerAutomatisch_dto, LagentrennerAutomatisch_element);
                    LagentrennerAutomatisch.Add(LagentrennerAutomatisch_dto);
                }
            }
            var LagentrennerAbgang = new DataContainerSet();
            if (bo.LagentrennerAbgang != null)
            {
                foreach (LadungstraegerErfassungPositionDataContainer LagentrennerAbgang_element in bo.LagentrennerAbgang)
                {
                    if (string.IsNullOrWhiteSpace(bo.Kennzeichen))
                    {
                        continue;
                    }
                    var LagentrennerAbgang_dto = new DataContainer();
                    FillDtoLadungstraegerErfassungPositionen(LagentrennerAbgang_dto, LagentrennerAbgang_element);
                    LagentrennerAbgang.Add(LagentrennerAbgang_dto);
                }
            }
            var LagentrennerZugang = new DataContainerSet();
            if (bo.LagentrennerZugang != null)
            {
                foreach (LadungstraegerErfassungPositionDataContainer LagentrennerZugang_element in bo.LagentrennerZugang)
                {
                    if (string.IsNullOrWhiteSpace(bo.Kennzeichen))
                    {
                        continue;
                    }
                    var LagentrennerZugang_dto = new DataContainer();
                    FillDtoLadungstraegerErfassungPositionen(LagentrennerZugang_dto, LagentrennerZugang_element);
                    LagentrennerZugang.Add(LagentrennerZugang_dto);
                }
            }
            // Any child sets already on dto under these names are removed first, so after the
            // SetChild calls below each name holds the set built here. All seven sets are always
            // attached, even when empty or when the bo list was null.
            if (dto.ContainsChild("LadungstraegerVerleihbestaende")) dto.RemoveChild("LadungstraegerVerleihbestaende");
            if (dto.ContainsChild("LadungstraegerAutomatisch")) dto.RemoveChild("LadungstraegerAutomatisch");
            if (dto.ContainsChild("LadungstraegerAbgang")) dto.RemoveChild("LadungstraegerAbgang");
            if (dto.ContainsChild("LadungstraegerZugang")) dto.RemoveChild("LadungstraegerZugang");
            if (dto.ContainsChild("LagentrennerAutomatisch")) dto.RemoveChild("LagentrennerAutomatisch");
            if (dto.ContainsChild("LagentrennerAbgang")) dto.RemoveChild("LagentrennerAbgang");
            if (dto.ContainsChild("LagentrennerZugang")) dto.RemoveChild("LagentrennerZugang");
            // The Verleihbestand child is named LadungstraegerVerleihbestaende, unlike the bo
            // property. FillBoLadungstraegerErfassung reads it under the same name, so both sides
            // must change together.
            dto.SetChild(LadungstraegerVerleihbestand, "LadungstraegerVerleihbestaende");
            dto.SetChild(LadungstraegerAutomatisch, "LadungstraegerAutomatisch");
            dto.SetChild(LadungstraegerAbgang, "LadungstraegerAbgang");
            dto.SetChild(LadungstraegerZugang, "LadungstraegerZugang");
            dto.SetChild(LagentrennerAutomatisch, "LagentrennerAutomatisch");
            dto.SetChild(LagentrennerAbgang, "LagentrennerAbgang");
            dto.SetChild(LagentrennerZugang, "LagentrennerZugang");
        }

        /// <param name="dto">dto</param>
        /// <param name="bo">bo</param>
        private static void FillDtoLadungstraegerErfassungVerleihbestand(DataContainer dto, LadungstraegerErfassungVerleihbestandDataContainer bo)
        {
            // Row keys and UUIDs follow the same rule as the header: a missing UUID is generated
            // and stored back on the row.
            dto.KeyValue = bo.KeyValue;
            if (string.IsNullOrEmpty(bo.UuidValue))
            {
                bo.UuidValue = Guid.NewGuid().ToString();
            }
            dto.UuidValue = bo.UuidValue;
            dto.VersionStamp = bo.VersionStamp;
            // Every outgoing row is marked unchanged, whatever edits it carried when it was read
            // in.
            dto.State = DataContainerState.unchanged;

            dto.Fill("Artikel", bo.Kennzeichen);
            dto.Fill("Matchcode", bo.Matchcode);
            dto.Fill("Bestand", bo.Bestand);
            dto.Fill("Basismengeneinheit", bo.Basismengeneinheit);
            dto.Fill(KeyField5, bo.Kennzeichen);
            dto.Fill("Bezeichnung", bo.Bezeichnung);
            // LetzteBewegung is only written out. FillBoLadungstraegerErfassungVerleihbestand does
            // not read it back, so a round trip through the client drops it.
            dto.Fill("LetzteBewegung", bo.LetzteBewegung);
        }

        /// <param name="dto">dto</param>
        /// <param name="bo">bo</param>
        private static void FillDtoLadungstraegerErfassungPositionen(DataContainer dto, LadungstraegerErfassungPositionDataContainer bo)
        {
            dto.KeyValue = bo.KeyValue;
            if (string.IsNullOrEmpty(bo.UuidValue))
            {
                bo.UuidValue = Guid.NewGuid().ToString();
            }
            dto.UuidValue = bo.UuidValue;
            dto.VersionStamp = bo.VersionStamp;
            // Position rows also go out marked unchanged. Their VersionStamp is sent but not read
            // back by FillBoLadungstraegerErfassungPositionen.
            dto.State = DataContainerState.unchanged;

            dto.Fill(KeyField5, bo.Kennzeichen);
            dto.Fill("Bezeichnung", bo.Bezeichnung);
            dto.Fill("Anzahl", bo.Anzahl);
            dto.Fill("Faktor", bo.Faktor);
            dto.Fill("Berechnung", bo.Berechnung);
            dto.Fill("Bewegungsart", bo.Bewegungsart);
            dto.Fill("Verursacher", bo.Verursacher);
            dto.Fill("VerursacherIntern", bo.VerursacherIntern);
        }

        #endregion

        #region LadungstraegerErfassung //transform function for LadungstraegerErfassungDataContainer

        /// <param name="bo">bo</param>
        /// <param name="dto">dto</param>
        private static void FillBoLadungstraegerErfassung(LadungstraegerErfassungDataContainer bo, DataContainer dto)
        {
            // Key, UUID and version stamp are copied without a presence check, so whatever dto
            // carries, including empty values, overwrites the bo defaults.
            bo.KeyValue = dto.KeyValue;
            bo.UuidValue = dto.UuidValue;
            bo.VersionStamp = dto.VersionStamp;

            // Every other field is taken only if dto contains it. Fields the client omits keep the
            // defaults of the freshly created bo.
            if (dto.ContainsField(KeyField4)) bo.LadungstraegerErfassungJson = Conversion.ToString(dto[KeyField4]);
            if (dto.ContainsField("LadungstraegerErfassungLoadJson")) bo.LadungstraegerErfassungLoadJson = Conversion.ToString(dto["LadungstraegerErfassungLoadJson"]);
            if (dto.ContainsField(KeyField1)) bo.BelID = Conversion.ToInt32(dto[KeyField1]);
            if (dto.ContainsField(KeyField2)) bo.Erfassungsart = Conversion.ToInt16(dto[KeyField2]);
            // Kennzeichen must be read before the child sets below, because the position lists
            // test bo.Kennzeichen to decide whether to keep each row.
            if (dto.ContainsField(KeyField5)) bo.Kennzeichen = Conversion.ToString(dto[KeyField5]);
            if (dto.ContainsField("Wirkung")) bo.Wirkung = Conversion.ToInt16(dto["Wirkung"]);
            if (dto.ContainsField(KeyField3)) bo.Kto = Conversion.ToString(dto[KeyField3]);
            if (dto.ContainsField("Kunde")) bo.Kunde = Conversion.ToString(dto["Kunde"]);
            if (dto.ContainsField("KundeMatchcode")) bo.KundeMatchcode = Conversion.ToString(dto["KundeMatchcode"]);
            if (dto.ContainsField("Lieferant")) bo.Lieferant = Conversion.ToString(dto["Lieferant"]);
            if (dto.ContainsField("LieferantMatchcode")) bo.LieferantMatchcode = Conversion.ToString(dto["LieferantMatchcode"]);
            if (dto.ContainsField("Canceled")) bo.Canceled = Conversion.ToBoolean(dto["Canceled"]);
            if (dto.ContainsField("CanceledMessage")) bo.CanceledMessage = Conversion.ToString(dto["CanceledMessage"]);

            // Rows are appended to the bo's existing list, and here none are filtered out.
            var LadungstraegerVerleihbestand = dto.GetChild("LadungstraegerVerleihbestaende") as DataContainerSet;
            if (LadungstraegerVerleihbestand != null)
            {
                foreach (DataContainer element in LadungstraegerVerleihbestand)
                {
                    var LadungstraegerVerleihbestandDataContainer = new LadungstraegerErfassungVerleihbestandDataContainer();
                    FillBoLadungstraegerErfassungVerleihbestand(LadungstraegerVerleihbestandDataContainer, element);
                    bo.LadungstraegerVerleihbestand.Add(LadungstraegerVerleihbestandDataContainer);
                }
            }
            var LadungstraegerAutomatisch = dto.GetChild("LadungstraegerAutomatisch") as DataContainerSet;
            if (LadungstraegerAutomatisch != null)
            {
                foreach (DataContainer element in LadungstraegerAutomatisch)
                {
                    var LadungstraegerAutomatischDataContainer = new LadungstraegerErfassungPositionDataContainer();
                    FillBoLadungstraegerErfassungPositionen(LadungstraegerAutomatischDataContainer, element);
                    // Each row is converted even when it is then discarded. If the header
                    // Kennzeichen is blank or missing, all six position lists receive no rows at
                    // all.
                    if (!string.IsNullOrWhiteSpace(bo.Kennzeichen))
                        bo.LadungstraegerAutomatisch.Add(LadungstraegerAutomatischDataContainer);
                }
            }
            var LadungstraegerAbgang = dto.GetChild("LadungstraegerAbgang") as DataContainerSet;
            if (LadungstraegerAbgang != null)
            {
                foreach (DataContainer element in LadungstraegerAbgang)
                {
                    var LadungstraegerAbgangDataContainer = new LadungstraegerErfassungPositionDataContainer();
                    FillBoLadungstraegerErfassungPositionen(LadungstraegerAbgangDataContainer, element);
                    if (!string.IsNullOrWhiteSpace(bo.Kennzeichen))
                        bo.LadungstraegerAbgang.Add(LadungstraegerAbgangDataContainer);
                }
            }
            var LadungstraegerZugang = dto.GetChild("LadungstraegerZugang") as DataContainerSet;
            if (LadungstraegerZugang != null)
            {
                foreach (DataContainer element in LadungstraegerZugang)
                {
                    var LadungstraegerZugangDataContainer = new LadungstraegerErfassungPositionDataContainer();
                    FillBoLadungstraegerErfassungPositionen(LadungstraegerZugangDataContainer, element);
                    if (!string.IsNullOrWhiteSpace(bo.Kennzeichen))
                        bo.LadungstraegerZugang.Add(LadungstraegerZugangDataContainer);
                }
            }
            var LagentrennerAutomatisch = dto.GetChild("LagentrennerAutomatisch") as DataContainerSet;
            if (LagentrennerAutomatisch != null)
            {
                foreach (DataContainer element in LagentrennerAutomatisch)
                {
                    var LagentrennerAutomatischDataContainer = new LadungstraegerErfassungPositionDataContainer();
                    FillBoLadungstraegerErfassungPositionen(LagentrennerAutomatischDataContainer, element);
                    if (!string.IsNullOrWhiteSpace(bo.Kennzeichen))
                        bo.LagentrennerAutomatisch.Add(LagentrennerAutomatischDataContainer);
                }
            }
            var LagentrennerAbgang = dto.GetChild("LagentrennerAbgang") as DataContainerSet;
            if (LagentrennerAbgang != null)
            {
                foreach (DataContainer element in LagentrennerAbgang)
                {
                    var LagentrennerAbgangDataContainer = new LadungstraegerErfassungPositionDataContainer();
                    FillBoLadungstraegerErfassungPositionen(LagentrennerAbgangDataContainer, element);
                    if (!string.IsNullOrWhiteSpace(bo.Kennzeichen))
                        bo.LagentrennerAbgang.Add(LagentrennerAbgangDataContainer);
                }
            }
            var LagentrennerZugang = dto.GetChild("LagentrennerZugang") as DataContainerSet;
            if (LagentrennerZugang != null)
            {
                foreach (DataContainer element in LagentrennerZugang)
                {
                    var LagentrennerZugangDataContainer = new LadungstraegerErfassungPositionDataContainer();
                    FillBoLadungstraegerErfassungPositionen(LagentrennerZugangDataContainer, element);
                    if (!string.IsNullOrWhiteSpace(bo.Kennzeichen))
                        bo.LagentrennerZugang.Add(LagentrennerZugangDataContainer);
                }
            }
        }

        /// <param name="bo">bo</param>
        /// <param name="dto">dto</param>
        private static void FillBoLadungstraegerErfassungVerleihbestand(LadungstraegerErfassungVerleihbestandDataContainer bo, DataContainer dto)
        {
            // Only key and UUID are copied for a Verleihbestand row. VersionStamp and
            // LetzteBewegung are not read back.
            bo.KeyValue = dto.KeyValue;
            bo.UuidValue = dto.UuidValue;

            if (dto.ContainsField("Artikel")) bo.Artikel = Conversion.ToString(dto["Artikel"]);
            if (dto.ContainsField("Matchcode")) bo.Matchcode = Conversion.ToString(dto["Matchcode"]);
            if (dto.ContainsField("Bestand")) bo.Bestand = Conversion.ToDecimal(dto["Bestand"]);
            if (dto.ContainsField("Basismengeneinheit")) bo.Basismengeneinheit = Conversion.ToString(dto["Basismengeneinheit"]);
            if (dto.ContainsField("Bezeichnung")) bo.Bezeichnung = Conversion.ToString(dto["Bezeichnung"]);
            if (dto.ContainsField(KeyField5)) bo.Kennzeichen = Conversion.ToString(dto[KeyField5]);

            // Rows without a key get one derived from Artikel. string.Format turns a null Artikel
            // into an empty string before encoding, and two keyless rows with the same Artikel
            // receive the same KeyValue.
            if (string.IsNullOrWhiteSpace(bo.KeyValue))
                bo.KeyValue = string.Format("{0}", bo.Artikel).Base64Encode();
        }

        /// <param name="bo">bo</param>
        /// <param name="dto">dto</param>
        private static void FillBoLadungstraegerErfassungPositionen(LadungstraegerErfassungPositionDataContainer bo, DataContainer dto)
        {
            // A position row's KeyValue and UuidValue are taken directly from the incoming
            // container. Only an empty key is replaced below.
            bo.KeyValue = dto.KeyValue;
            bo.UuidValue = dto.UuidValue;

            if (dto.ContainsField(KeyField5)) bo.Kennzeichen = Conversion.ToString(dto[KeyField5]);
            if (dto.ContainsField("Bezeichnung")) bo.Bezeichnung = Conversion.ToString(dto["Bezeichnung"]);
            if (dto.ContainsField("Anzahl")) bo.Anzahl = Conversion.ToInt32(dto["Anzahl"]);
            if (dto.ContainsField("Faktor")) bo.Faktor = Conversion.ToDecimal(dto["Faktor"]);
            if (dto.ContainsField("Berechnung")) bo.Berechnung = Conversion.ToInt16(dto["Berechnung"]);
            if (dto.ContainsField("Bewegungsart")) bo.Bewegungsart = Conversion.ToString(dto["Bewegungsart"]);
            if (dto.ContainsField("Verursacher")) bo.Verursacher = Conversion.ToInt16(dto["Verursacher"]);
            if (dto.ContainsField("VerursacherIntern")) bo.VerursacherIntern = Conversion.ToInt16(dto["VerursacherIntern"]);

            // Keyless position rows get a key derived from their Kennzeichen, so keyless rows with
            // equal Kennzeichen, for example two rows both marked "X", end up with the same
            // KeyValue.
            if (string.IsNullOrWhiteSpace(bo.KeyValue))
                bo.KeyValue = string.Format("{0}", bo.Kennzeichen).Base64Encode();
        }

        #endregion
    }
}
