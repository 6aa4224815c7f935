/*
 * Serves per-user printer and report assignment records through the real-time data service
 * interface, keyed by user name. Each read, create, update and delete builds a
 * DruckerBerichtZuordnungManager for the service's Mandant and exchanges
 * DruckerBerichtZuordnungItem objects with it. Incoming containers are copied into a fresh item by
 * FillBo, and results are copied back into the container by FillDto. After every write the record
 * is read again so the caller receives the stored state, and Update first compares version stamps
 * to detect concurrent edits.
 */
namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataServices
{
    using Renlarex.Core.Data;
    using Renlarex.Core.Logging;
    using Renlarex.OfficeLine.Shared.RealTimeData;
    using Renlarex.Shared.RealTimeData.Common;
    using System;
    using belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataContainers;
    using belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataServices;
    using Renlarex.Shared.RealTimeData.Common.Utilities;

    public class DruckerBerichtZuordnungDataService : DataServiceBase
    {
        /// <summary>
        /// Name of the container field that holds the user name; it is both the primary key set in
        /// PrepareMetadata and the field both fill methods map to UserName.
        /// </summary>
        private const string KeyField1 = "UserName";

        private const string UuidTag = "$uuid";

        private const string IsDirtyTag = "IsDirty";
        private const string IsSelectedTag = "IsSelected";
        private const string IsDeletedTag = "IsDeleted";
        private const string IsTemporarySavedTag = "IsTemporarySaved";

        public override void PrepareMetadata(DataObjectBase rawMetadata)
        {
            // Metadata of any other type passes through unchanged.
            if (rawMetadata is DataStructure structure)
            {
                if (!string.IsNullOrEmpty(KeyField1))
                {
                    // The primary key is only assigned when the structure really has a UserName
                    // field, so a structure without it keeps whatever key it had.
                    var mandantField = structure.Fields.TryGetItem(KeyField1);
                    if (mandantField != null)
                    {
                        structure.PrimaryKeyField1 = KeyField1;
                    }
                }
            }
        }

        /// <summary>
        /// Builds an empty container for a new record from a default item; if that item has no
        /// uuid, FillDto generates one.
        /// </summary>
        public override DataActionResult<DataContainer> GetTemplate(DataActionRequest request)
        {
            var container = new DataContainer();
            var bo = new DruckerBerichtZuordnungItem();
            FillDto(container, bo);
            // Cleared after FillDto so the template is not bound to any stored key or version,
            // overriding whatever the default item carried.
            container.KeyValue = string.Empty;
            container.VersionStamp = string.Empty;
            return DataActionResult.Succeeded(container);
        }

        public override DataActionResult<DataContainer> GetItem(DataActionRequest request)
        {
            // Decoding happens outside the try block, so a malformed key throws to the caller
            // instead of becoming a ServerError result; only the first decoded key part is used,
            // as the user name.
            var keys = DecodeKeys(request.Key);
            var container = new DataContainer();
            var bo = new DruckerBerichtZuordnungItem();

            var manager = new DruckerBerichtZuordnungManager(Mandant);
            try
            {
                // A DataNotFoundException raised here becomes NotFound; any other exception,
                // including one from FillDto, becomes ServerError.
                bo = manager.GetItem(Convert.ToString(keys[0]));
                FillDto(container, bo);

                return DataActionResult.Succeeded(container);
            }
            catch (DataNotFoundException)
            {
                // if there's no record, return no data
                return DataActionResult.NotFound<DataContainer>();
            }
            catch (Exception exception)
            {
                return DataActionResult.ServerError<DataContainer>(exception);
            }
        }

        public override DataActionResult<DataContainerSet> GetList(DataActionRequest request)
        {
            throw new NotImplementedException("GetList");
        }

        /// <summary>
        /// There is no try block here, so any failure from the manager or the conversions
        /// propagates to the caller. The manager's Update call stores the new record, and the
        /// record is read back by UserName so the returned container carries stored values such as
        /// the version stamp.
        /// </summary>
        public override DataActionResult<DataContainer> Create(DataActionRequest<DataContainer> request)
        {
            var item = new DruckerBerichtZuordnungItem();
            var manager = new DruckerBerichtZuordnungManager(Mandant);

            FillBo(item, request.Data);
            manager.Update(item);
            item = manager.GetItem(item.UserName);
            FillDto(request.Data, item);

            return DataActionResult.Succeeded(request.Data);
        }

        public override DataActionResult<DataContainer> Update(DataActionRequest<DataContainer> request)
        {
            // The key comes from the container's KeyValue, not from request.Key as in GetItem and
            // Delete.
            var keys = DecodeKeys(request.Data.KeyValue);
            var item = new DruckerBerichtZuordnungItem();
            var manager = new DruckerBerichtZuordnungManager(Mandant);

            try
            {
                item = manager.GetItem(Convert.ToString(keys[0]));

                // A stamp that differs from the stored one means the record changed since the
                // client read it; the Concurrency result carries the current stored data.
                if (item.VersionStamp != request.VersionStamp)
                {
                    // GetItem reads through request.Key, so that key must identify the same record
                    // as the container's KeyValue for the returned data to match.
                    return DataActionResult.Concurrency(GetItem(request).Data);
                }

                // A fresh item is filled rather than the loaded one, so fields absent from the
                // container take the item's defaults instead of keeping their stored values.
                item = new DruckerBerichtZuordnungItem();
                FillBo(item, request.Data);
                manager.Update(item);
                // Re-read by the UserName from the container, so the response reflects what the
                // manager actually stored, including a new version stamp.
                item = manager.GetItem(item.UserName);
                FillDto(request.Data, item);

                return DataActionResult.Succeeded(request.Data);
            }
            catch (DataNotFoundException)
            {
                // if the record is not found
                return DataActionResult.NotFound<DataContainer>();
            }
            catch (Exception exception)
            {
                return DataActionResult.ServerError<DataContainer>(exception);
            }
        }

        /// <summary>
        /// The record is loaded first so a missing key yields NotFound before any delete is
        /// attempted; deletion then uses the stored user name.
        /// </summary>
        public override DataActionResult Delete(DataActionRequest request)
        {
            try
            {
                var keys = DecodeKeys(request.Key);
                var item = new DruckerBerichtZuordnungItem();
                var manager = new DruckerBerichtZuordnungManager(Mandant);
                item = manager.GetItem(Convert.ToString(keys[0]));
                manager.Delete(item.UserName);

                return DataActionResult.Succeeded();
            }
            catch (DataNotFoundException)
            {
                // if the record is not found
                return DataActionResult.NotFound<DataContainer>();
            }
            catch (Exception exception)
            {
                return DataActionResult.ServerError<DataContainer>(exception);
            }
        }

        /// <summary>
        /// Round-trips the container through an item. Values pass through the same conversions as a
        /// save, and a container without a uuid gets a newly generated one.
        /// </summary>
        public override DataServiceExecuteResponse Execute(DataServiceExecuteRequest request)
        {
            var item = new DruckerBerichtZuordnungItem();
            FillBo(item, request.Data);

            switch (request.MethodName)
            {
                case "ConvertRTFToPlain":
                    break;
            }

            FillDto(request.Data, item);
            return DataServiceExecuteResponse.SuccessResponse(request.Data);
        }

        /// <summary>
        /// Single entry point for item-to-container copying used by every operation.
        /// </summary>
        private static void FillDto(DataContainer dto, DruckerBerichtZuordnungItem bo)
        {
            FillDtoDruckerBerichtZuordnung(dto, bo);
        }

        /// <summary>
        /// Single entry point for container-to-item copying used by every write path.
        /// </summary>
        private static void FillBo(DruckerBerichtZuordnungItem bo, DataContainer dto)
        {
            FillBoDruckerBerichtZuordnung(bo, dto);
        }

        /// <summary>
        /// Copies key, uuid and version stamp, then every mapped field under its container name.
        /// </summary>
        private static void FillDtoDruckerBerichtZuordnung(DataContainer dto, DruckerBerichtZuordnungItem bo)
        {
            dto.KeyValue = bo.KeyValue;
            // The generated uuid is written into the item as well, so the item and the container
            // end up with the same value.
            if (string.IsNullOrEmpty(bo.UuidValue)) { bo.UuidValue = Guid.NewGuid().ToString(); }
            dto.UuidValue = bo.UuidValue;
            dto.VersionStamp = bo.VersionStamp;

            // Each field name here must match the one read in FillBoDruckerBerichtZuordnung, or a
            // value will not survive a save and reload.
            dto.Fill("Mandant", bo.Mandant);
            dto.Fill(KeyField1, bo.UserName);
            dto.Fill("EkBericht", bo.EkBericht);
            dto.Fill("EkDrucker", bo.EkDrucker);
            dto.Fill("VkBericht", bo.VkBericht);
            dto.Fill("VkDrucker", bo.VkDrucker);
            dto.Fill("MenuBericht", bo.MenuBericht);
            dto.Fill("MenuDrucker", bo.MenuDrucker);
            dto.Fill("LagerBericht", bo.LagerBericht);
            dto.Fill("LagerDrucker", bo.LagerDrucker);
            dto.Fill("FaBericht", bo.FaBericht);
            dto.Fill("FaDrucker", bo.FaDrucker);
            dto.Fill("FaPosBericht", bo.FaPosBericht);
            dto.Fill("FaPosDrucker", bo.FaPosDrucker);
            dto.Fill("FaFertigmeldungBericht", bo.FaFertigmeldungBericht);
            dto.Fill("FaFertigmeldungDrucker", bo.FaFertigmeldungDrucker);
            dto.Fill("ArbeitsplatzBericht", bo.ArbeitsplatzBericht);
            dto.Fill("ArbeitsplatzDrucker", bo.ArbeitsplatzDrucker);
            dto.Fill("ArbeitsgangBericht", bo.ArbeitsgangBericht);
            dto.Fill("ArbeitsgangDrucker", bo.ArbeitsgangDrucker);
            dto.Fill("AdresseBelegBericht", bo.AdresseBelegBericht);
            dto.Fill("AdresseBelegDrucker", bo.AdresseBelegDrucker);
            dto.Fill("AdresseStammBericht", bo.AdresseStammBericht);
            dto.Fill("AdresseStammDrucker", bo.AdresseStammDrucker);
            dto.Fill("MitarbeiterBericht", bo.MitarbeiterBericht);
            dto.Fill("MitarbeiterDrucker", bo.MitarbeiterDrucker);
            dto.Fill("AnlagenBericht", bo.AnlagenBericht);
            dto.Fill("AnlagenDrucker", bo.AnlagenDrucker);
        }

        /// <summary>
        /// Only fields present in the container overwrite the item; absent fields keep the item's
        /// current values, which for a fresh item are its defaults.
        /// </summary>
        private static void FillBoDruckerBerichtZuordnung(DruckerBerichtZuordnungItem bo, DataContainer dto)
        {
            // Key, uuid and version stamp are copied unconditionally, even when empty.
            bo.KeyValue = dto.KeyValue;
            bo.UuidValue = dto.UuidValue;
            bo.VersionStamp = dto.VersionStamp;

            // Mandant is the only numeric field and is converted to an integer.
            if (dto.ContainsField("Mandant")) bo.Mandant = Conversion.ToInt32(dto["Mandant"]);
            // UserName is converted with the flag set to true, while every other text field below
            // uses false.
            if (dto.ContainsField(KeyField1)) bo.UserName = Conversion.ToString(dto[KeyField1], true);
            if (dto.ContainsField("EkBericht")) bo.EkBericht = Conversion.ToString(dto["EkBericht"], false);
            if (dto.ContainsField("EkDrucker")) bo.EkDrucker = Conversion.ToString(dto["EkDrucker"], false);
            if (dto.ContainsField("VkBericht")) bo.VkBericht = Conversion.ToString(dto["VkBericht"], false);
            if (dto.ContainsField("VkDrucker")) bo.VkDrucker = Conversion.ToString(dto["VkDrucker"], false);
            if (dto.ContainsField("MenuBericht")) bo.MenuBericht = Conversion.ToString(dto["MenuBericht"], false);
            if (dto.ContainsField("MenuDrucker")) bo.MenuDrucker = Conversion.ToString(dto["MenuDrucker"], false);
            if (dto.ContainsField("LagerBericht")) bo.LagerBericht = Conversion.ToString(dto["LagerBericht"], false);
            if (dto.ContainsField("LagerDrucker")) bo.LagerDrucker = Conversion.ToString(dto["LagerDrucker"], false);
            if (dto.ContainsField("FaBericht")) bo.FaBericht = Conversion.ToString(dto["FaBericht"], false);
            if (dto.ContainsField("FaDrucker")) bo.FaDrucker = Conversion.ToString(dto["FaDrucker"], false);
            if (dto.ContainsField("FaPosBericht")) bo.FaPosBericht = Conversion.ToString(dto["FaPosBericht"], false);
            if (dto.ContainsField("FaPosDrucker")) bo.FaPosDrucker = Conversion.ToString(dto["FaPosDrucker"], false);
            if (dto.ContainsField("FaFertigmeldungBericht")) bo.FaFertigmeldungBericht = Conversion.ToString(dto["FaFertigmeldungBericht"], false);
            if (dto.ContainsField("FaFertigmeldungDrucker")) bo.FaFertigmeldungDrucker = Conversion.ToString(dto["FaFertigmeldungDrucker"], false);
            if (dto.ContainsField("ArbeitsplatzBericht")) bo.ArbeitsplatzBericht = Conversion.ToString(dto["ArbeitsplatzBericht"], false);
            if (dto.ContainsField("ArbeitsplatzDrucker")) bo.ArbeitsplatzDrucker = Conversion.ToString(dto["ArbeitsplatzDrucker"], false);
            if (dto.ContainsField("ArbeitsgangBericht")) bo.ArbeitsgangBericht = Conversion.ToString(dto["ArbeitsgangBericht"], false);
            if (dto.ContainsField("ArbeitsgangDrucker")) bo.ArbeitsgangDrucker = Conversion.ToString(dto["ArbeitsgangDrucker"], false);
            if (dto.ContainsField("AdresseBelegBericht")) bo.AdresseBelegBericht = Conversion.ToString(dto["AdresseBelegBericht"], false);
            if (dto.ContainsField("AdresseBelegDrucker")) bo.AdresseBelegDrucker = Conversion.ToString(dto["AdresseBelegDrucker"], false);
            if (dto.ContainsField("AdresseStammBericht")) bo.AdresseStammBericht = Conversion.ToString(dto["AdresseStammBericht"], false);
            if (dto.ContainsField("AdresseStammDrucker")) bo.AdresseStammDrucker = Conversion.ToString(dto["AdresseStammDrucker"], false);
            if (dto.ContainsField("MitarbeiterBericht")) bo.MitarbeiterBericht = Conversion.ToString(dto["MitarbeiterBericht"], false);
            if (dto.ContainsField("MitarbeiterDrucker")) bo.MitarbeiterDrucker = Conversion.ToString(dto["MitarbeiterDrucker"], false);
            if (dto.ContainsField("AnlagenBericht")) bo.AnlagenBericht = Conversion.ToString(dto["AnlagenBericht"], false);
            if (dto.ContainsField("AnlagenDrucker")) bo.AnlagenDrucker = Conversion.ToString(dto["AnlagenDrucker"], false);
        }
    }
}
