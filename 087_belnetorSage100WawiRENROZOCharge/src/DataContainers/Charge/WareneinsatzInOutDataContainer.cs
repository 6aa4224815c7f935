/*
 * Converts a WareneinsatzItem to and from a keyed field container in both directions. All public
 * instance and static entry points pass their work to two private workers. FillDtoWareneinsatz
 * copies client info, an encoded key, a version stamp and each listed item property into named
 * fields. FillBoWareneinsatz reads them back, takes the owner id from the given Mandant, and
 * copies only the fields the container holds. Several field names differ from the property names,
 * so the two workers must be changed together, and both log and rethrow any exception.
 */
using System;
using System.Diagnostics;
using Renlarex.Core.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
using belnetor.RENROZO.Chargen;

using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Integration.Logging;

using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

using Renlarex.Shared.RealTimeData.Common.Utilities;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataContainers.Charge
{
    public class WareneinsatzInOutDataContainer : DataContainer
    {
        /// <summary>
        /// "ID" is the only key field, used by the Id property and by both workers; the second and
        /// third key fields are null.
        /// </summary>
        internal const string KeyField1 = "ID";
        internal const string KeyField2 = null;
        internal const string KeyField3 = null;

        #region Constructors
        public WareneinsatzInOutDataContainer() : base() { }
        /// <summary>
        /// The base constructor receives the given container viewed as IDataContainerElement.
        /// </summary>
        public WareneinsatzInOutDataContainer(DataContainer dc) : base(dc as IDataContainerElement) { }

        #endregion

        #region Properties

        public int Id
        {
            // The getter reads the "ID" field through DataContainerTools.GetInt32, and the setter
            // writes the raw value back to the same field.
            get { return DataContainerTools.GetInt32(this, KeyField1); }
            set { this[KeyField1] = value; }
        }
        #endregion Properties

        #region To / From DataContainer

        /// <summary>
        /// Produces the same result as creating a container and calling FillDataContainer on it.
        /// </summary>
        public static WareneinsatzInOutDataContainer ToDataContainer(WareneinsatzItem item)
        {
            WareneinsatzInOutDataContainer dto = new WareneinsatzInOutDataContainer();
            dto.FillDataContainer(item);
            return dto;
        }
        public void FillDataContainer(WareneinsatzItem bo)
        {
            FillDtoWareneinsatz(this, bo);
        }

        /// <summary>
        /// Static form of the instance overload that fills a caller-supplied container instead of
        /// this one.
        /// </summary>
        public static void FillDataContainer(WareneinsatzInOutDataContainer dto, WareneinsatzItem bo)
        {
            FillDtoWareneinsatz(dto, bo);
        }

        /// <summary>
        /// Starts from a new item, so any field missing from the container leaves that property at
        /// the new item's default.
        /// </summary>
        public WareneinsatzItem FromDataContainer(Mandant man)
        {
            WareneinsatzItem bo = new WareneinsatzItem();
            FillBoWareneinsatz(man, bo, this);
            return bo;
        }

        /// <summary>
        /// Writes into an existing item, so fields missing from the container keep the item's
        /// current values, which allows partial updates.
        /// </summary>
        public static void FillBo(Mandant man, WareneinsatzItem bo, WareneinsatzInOutDataContainer dto)
        {
            FillBoWareneinsatz(man, bo, dto);
        }

        private static void FillDtoWareneinsatz(WareneinsatzInOutDataContainer dto, WareneinsatzItem bo)
        {
            try
            {
                ParameterBag bag = bo.Bag;
                // Client info from the item's Bag goes into the container before any field data;
                // FillBoWareneinsatz reverses this with ContainerToClientInfos.
                DataContainerHelper.ClientInfosToContainer(ref bag, dto);

                // The container key is built from the ID as a string, so ID 42 is passed to
                // EncodeKeys as "42".
                dto.KeyValue = DataContainerHelper.EncodeKeys(bo.ID.ToString());
                // A null Timestamp is replaced by an eight-byte zero array, so this path always
                // sets a non-null VersionStamp; otherwise the Timestamp bytes are converted to a
                // string and then Base64-encoded.
                dto.VersionStamp = bo.Timestamp == null ? (ConverterTools.ByteArrayToString(new byte[8]).Base64Encode()) : ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode();

                // The ID is also stored as a plain field, in addition to the encoded container
                // key, so FillBoWareneinsatz can read it back with ContainsField.
                dto.Fill(KeyField1, bo.ID);

                dto.Fill("WareneinsatzID", bo.WareneinsatzID);
                dto.Fill("KeyValueFirstLevel", bo.KeyValueFirstLevel);
                dto.Fill("LevelIndex", bo.LevelIndex);
                dto.Fill("Ebene", bo.Ebene);
                dto.Fill("KeyValue", bo.KeyValue);
                dto.Fill("Artikelnummer", bo.Artikelnummer);
                dto.Fill("AuspraegungId", bo.AuspraegungID);
                dto.Fill("Charge", bo.Charge);
                dto.Fill("Matchcode", bo.Matchcode);
                dto.Fill("AuspraegungText", bo.AuspraegungText);
                dto.Fill("Basismengeneinheit", bo.Basismengeneinheit);
                dto.Fill("DezimalstellenBasis", bo.DezimalstellenBasis);
                dto.Fill("Warennummer", bo.Warennummer);
                dto.Fill("Verfallsdatum", bo.Verfallsdatum);
                // The status fields carry an "aba" prefix here and on the reading side, while the
                // item properties do not.
                dto.Fill("abaFreigabeStatus", bo.FreigabeStatus);
                dto.Fill("abaFreigabeStatusShow", bo.FreigabeStatusShow);
                // "Menge" holds MengeFM and "WEMenge" holds MengeMA, and the reading side maps
                // them back the same way.
                dto.Fill("Menge", bo.MengeFM);
                dto.Fill("WEKeyValue", bo.WEKeyValue);
                dto.Fill("WEArtikelnummer", bo.WEArtikelnummer);
                dto.Fill("WEAuspraegungId", bo.WEAuspraegungID);
                dto.Fill("WEMatchcode", bo.WEMatchcode);
                dto.Fill("WEAuspraegungText", bo.WEAuspraegungText);
                dto.Fill("WEBasismengeneinheit", bo.WEBasismengeneinheit);
                dto.Fill("WEDezimalstellenBasis", bo.WEDezimalstellenBasis);
                dto.Fill("WEWarennummer", bo.WEWarennummer);
                dto.Fill("WECharge", bo.WECharge);
                dto.Fill("WEVerfallsdatum", bo.WEVerfallsdatum);
                dto.Fill("WEabaFreigabeStatus", bo.WEFreigabeStatus);
                dto.Fill("WEabaFreigabeStatusShow", bo.WEFreigabeStatusShow);
                dto.Fill("WEMenge", bo.MengeMA);
                dto.Fill("Bemerkungen", bo.Bemerkungen);
                dto.Fill("Datum", bo.Datum);
                // The item's BelID is stored under "FABelID".
                dto.Fill("FABelID", bo.BelID);
                // The raw Timestamp is stored as a field as well, but FillBoWareneinsatz restores
                // Timestamp from VersionStamp and does not read this field.
                dto.Fill("Timestamp", bo.Timestamp);
            }
            catch (Exception ex)
            {
                TraceLog.LogError(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
                throw;
            }
        }

        private static void FillBoWareneinsatz(Mandant man, WareneinsatzItem bo, WareneinsatzInOutDataContainer dto)
        {
            try
            {
                ParameterBag bag = bo.Bag;
                // Container client info is copied into the item's Bag, mirroring the fill
                // direction.
                DataContainerHelper.ContainerToClientInfos(ref bag, dto);

                // The owner id always comes from the man argument and never from the container; a
                // null man throws here, and that exception is logged and rethrown.
                bo.Mandant = man.Id;
                // Timestamp is overwritten only when a VersionStamp exists, by decoding Base64 and
                // turning the string back into bytes, which reverses the encoding in
                // FillDtoWareneinsatz.
                if (dto.VersionStamp != null) bo.Timestamp = ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());

                // Each assignment is guarded by ContainsField, so absent fields leave the property
                // untouched; a value that fails conversion throws into the catch block.
                if (dto.ContainsField(KeyField1)) bo.ID = Conversion.ToInt32(dto[KeyField1]);

                if (dto.ContainsField("WareneinsatzID")) bo.WareneinsatzID = Conversion.ToInt32(dto["WareneinsatzID"]);
                if (dto.ContainsField("KeyValueFirstLevel")) bo.KeyValueFirstLevel = Conversion.ToString(dto["KeyValueFirstLevel"]);
                if (dto.ContainsField("LevelIndex")) bo.LevelIndex = Conversion.ToString(dto["LevelIndex"]);
                if (dto.ContainsField("Ebene")) bo.Ebene = Conversion.ToString(dto["Ebene"]);
                if (dto.ContainsField("KeyValue")) bo.KeyValue = Conversion.ToString(dto["KeyValue"]);
                if (dto.ContainsField("Artikelnummer")) bo.Artikelnummer = Conversion.ToString(dto["Artikelnummer"]);
                if (dto.ContainsField("AuspraegungId")) bo.AuspraegungID = Conversion.ToInt32(dto["AuspraegungId"]);
                if (dto.ContainsField("Matchcode")) bo.Matchcode = Conversion.ToString(dto["Matchcode"]);
                if (dto.ContainsField("AuspraegungText")) bo.AuspraegungText = Conversion.ToString(dto["AuspraegungText"]);
                if (dto.ContainsField("Basismengeneinheit")) bo.Basismengeneinheit = Conversion.ToString(dto["Basismengeneinheit"]);
                if (dto.ContainsField("DezimalstellenBasis")) bo.DezimalstellenBasis = Conversion.ToInt32(dto["DezimalstellenBasis"]);
                if (dto.ContainsField("Warennummer")) bo.Warennummer = Conversion.ToString(dto["Warennummer"]);
                if (dto.ContainsField("Charge")) bo.Charge = Conversion.ToString(dto["Charge"]);
                if (dto.ContainsField("abaFreigabeStatus")) bo.FreigabeStatus = Conversion.ToInt32(dto["abaFreigabeStatus"]);
                if (dto.ContainsField("abaFreigabeStatusShow")) bo.FreigabeStatusShow = Conversion.ToString(dto["abaFreigabeStatusShow"]);
                // Verfallsdatum and WEVerfallsdatum use the nullable conversion, while Datum uses
                // the non-nullable ToDateTime.
                if (dto.ContainsField("Verfallsdatum")) bo.Verfallsdatum = Conversion.ToNullableDateTime(dto["Verfallsdatum"]);
                if (dto.ContainsField("Menge")) bo.MengeFM = Conversion.ToDecimal(dto["Menge"]);
                if (dto.ContainsField("WEKeyValue")) bo.WEKeyValue = Conversion.ToString(dto["WEKeyValue"]);
                if (dto.ContainsField("WEArtikelnummer")) bo.WEArtikelnummer = Conversion.ToString(dto["WEArtikelnummer"]);
                if (dto.ContainsField("WEAuspraegungId")) bo.WEAuspraegungID = Conversion.ToInt32(dto["WEAuspraegungId"]);
                if (dto.ContainsField("WEMatchcode")) bo.WEMatchcode = Conversion.ToString(dto["WEMatchcode"]);
                if (dto.ContainsField("WEAuspraegungText")) bo.WEAuspraegungText = Conversion.ToString(dto["WEAuspraegungText"]);
                if (dto.ContainsField("WEBasismengeneinheit")) bo.WEBasismengeneinheit = Conversion.ToString(dto["WEBasismengeneinheit"]);
                if (dto.ContainsField("WEDezimalstellenBasis")) bo.WEDezimalstellenBasis = Conversion.ToInt32(dto["WEDezimalstellenBasis"]);
                if (dto.ContainsField("WEWarennummer")) bo.WEWarennummer = Conversion.ToString(dto["WEWarennummer"]);
                if (dto.ContainsField("WECharge")) bo.WECharge = Conversion.ToString(dto["WECharge"]);
                if (dto.ContainsField("WEVerfallsdatum")) bo.WEVerfallsdatum = Conversion.ToNullableDateTime(dto["WEVerfallsdatum"]);
                if (dto.ContainsField("WEabaFreigabeStatus")) bo.WEFreigabeStatus = Conversion.ToInt32(dto["WEabaFreigabeStatus"]);
                if (dto.ContainsField("WEabaFreigabeStatusShow")) bo.WEFreigabeStatusShow = Conversion.ToString(dto["WEabaFreigabeStatusShow"]);
                if (dto.ContainsField("WEMenge")) bo.MengeMA = Conversion.ToDecimal(dto["WEMenge"]);
                if (dto.ContainsField("FABelID")) bo.BelID = Conversion.ToInt32(dto["FABelID"]);
                if (dto.ContainsField("Bemerkungen")) bo.Bemerkungen = Conversion.ToString(dto["Bemerkungen"]);
                if (dto.ContainsField("Datum")) bo.Datum = Conversion.ToDateTime(dto["Datum"]);

            }
            catch (Exception ex)
            {
                // A bare throw rethrows the original exception with its stack trace after it has
                // been logged.
                TraceLog.LogError(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
                throw;
            }
        }

        #endregion
    }
}
