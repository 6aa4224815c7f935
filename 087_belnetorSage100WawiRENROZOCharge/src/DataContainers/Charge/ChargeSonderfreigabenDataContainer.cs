/*
 * Copies a special-release entry of a charge to and from a generic data container. The public
 * entry points all run through FillDto or FillBoIntern, each of which logs and rethrows any
 * exception. FillDto needs the Mandant so it can look up the security description of the release
 * editor and the status editor. FillBoIntern applies the decoded key first, then the version stamp
 * and the fields, and calls an empty children hook last.
 */
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using System;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataContainers.Charge
{
    public class ChargeSonderfreigabenDataContainer : DataContainer
    {
        #region Konstanten/Statische Felder

        /// <summary>
        /// The key field is Sonderfreigabe, and KeyField2 and KeyField3 are empty.
        /// </summary>
        internal const string KeyField1 = "Sonderfreigabe";
        internal const string KeyField2 = "";
        internal const string KeyField3 = "";

        #endregion

        #region Konstruktor

        public ChargeSonderfreigabenDataContainer()
            : base() { }

        public ChargeSonderfreigabenDataContainer(DataContainer dc)
            : base(dc) { }

        #endregion

        #region ------------------------------------ Methoden ------------------------------------

        /// <summary>
        /// The Mandant is passed through to FillDto, which uses it to look up editor descriptions.
        /// </summary>
        public static ChargeSonderfreigabenDataContainer ToDataContainer(Mandant man, ChargeSonderfreigabeItem item)
        {
            var result = new ChargeSonderfreigabenDataContainer();
            result.FillDataContainer(man, item);

            return result;
        }
        public void FillDataContainer(Mandant man, ChargeSonderfreigabeItem bo)
        {
            FillDto(man, this, bo);
        }
        public static void FillDataContainer(Mandant man, ChargeSonderfreigabenDataContainer dto, ChargeSonderfreigabeItem bo)
        {
            FillDto(man, dto, bo);
        }
        /// <summary>
        /// The item is built without the Mandant, which reaches only FillBoIntern and its children
        /// hook.
        /// </summary>
        public ChargeSonderfreigabeItem FromDataContainer(Mandant man)
        {
            var result = new ChargeSonderfreigabeItem();
            FillBoIntern(man, result, this);

            return result;
        }
        public static void FillBo(Mandant man, ChargeSonderfreigabeItem bo, ChargeSonderfreigabenDataContainer dto)
        {
            FillBoIntern(man, bo, dto);
        }

        private static void FillDto(Mandant man, ChargeSonderfreigabenDataContainer dto, ChargeSonderfreigabeItem bo)
        {
            try
            {
                var bag = bo.Bag;
                DataContainerHelper.ClientInfosToContainer(ref bag, dto);

                // The encoded key holds the Sonderfreigabe value in both parts, and FillBoIntern
                // reads only the first part.
                dto.KeyValue = DataContainerHelper.EncodeKeys(new string[] { bo.Sonderfreigabe.ToString(), bo.Sonderfreigabe.ToString() });
                // The version stamp is encoded as in the other containers, and a missing timestamp
                // is sent as eight zero bytes.
                dto.VersionStamp = bo.Timestamp != null ? ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode() : ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();
                dto.Fill(KeyField1, bo.Sonderfreigabe);
                dto.Fill("Bezeichnung", bo.Bezeichnung);
                dto.Fill("FreigabeDatum", bo.FreigabeDatum.ToNullableDateTime());
                dto.Fill("FreigabeBearbeiter", bo.FreigabeBearbeiter);
                // The editor name is looked up among the security users, and when no user matches,
                // the null-conditional makes the description null.
                dto.Fill("FreigabeBearbeiterSecurityDescription", man.MainDevice.Entities.USysSecurityUser.GetItem(bo.FreigabeBearbeiter)?.DescriptionValue);
                dto.Fill("StatusDatum", bo.StatusDatum.ToNullableDateTime());
                dto.Fill("StatusBearbeiter", bo.StatusBearbeiter);
                dto.Fill("StatusBearbeiterSecurityDescription", man.MainDevice.Entities.USysSecurityUser.GetItem(bo.StatusBearbeiter)?.DescriptionValue);
                // Aktiv is written as the string "-1" or "0", or as null when the item holds no
                // value.
                if(bo.Aktiv.HasValue) dto.Fill("Aktiv", bo.Aktiv.GetValueOrDefault() ? "-1" : "0");
                else dto.Fill("Aktiv", null);

                FillDataContainerChildren(dto, bo);

            }
            catch (Exception exp)
            {
                Integration.Logging.TraceLog.LogError(exp.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + exp.StackTrace);
                throw;
            }
        }
        private static void FillBoIntern(Mandant man, ChargeSonderfreigabeItem bo, ChargeSonderfreigabenDataContainer dto)
        {
            try
            {
                var bag = bo.Bag;
                DataContainerHelper.ContainerToClientInfos(ref bag, dto);

                #region FillKeys
                // A Sonderfreigabe field in the container is applied after the decoded key and
                // overrides it.
                var keys = DataContainerHelper.DecodeKeys(dto.KeyValue);
                if (keys != null)
                {
                    bo.Sonderfreigabe = keys[0].ToInt32();
                }
                #endregion

                if (dto.VersionStamp != null) bo.Timestamp = ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());

                if (dto.ContainsField(KeyField1)) bo.Sonderfreigabe = Conversion.ToInt32(dto[KeyField1]);
                // Unlike the key field, these assignments run without a ContainsField check, so
                // each item value is replaced by whatever the container returns for that name.
                bo.Bezeichnung = Conversion.ToString(dto["Bezeichnung"]);
                bo.FreigabeDatum = Conversion.ToNullableDateTime(dto["FreigabeDatum"]);
                bo.FreigabeBearbeiter = Conversion.ToString(dto["FreigabeBearbeiter"]);
                bo.StatusDatum = Conversion.ToNullableDateTime(dto["StatusDatum"]);
                bo.StatusBearbeiter = Conversion.ToString(dto["StatusBearbeiter"]);
                bo.Aktiv = dto["Aktiv"].ToBoolean();
                bo.Aktiv = DataContainerTools.GetNullableBool(dto, "Aktiv");
                // The children hook runs only after all fields are set.
                FillFromDataContainerChildren(man, dto, bo);

            }
            catch (Exception exp)
            {
                // The exception is logged with its stack trace and rethrown unchanged to the
                // caller.
                Integration.Logging.TraceLog.LogError(exp.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + exp.StackTrace);
                throw;
            }
        }

        private static void FillDataContainerChildren(ChargeSonderfreigabenDataContainer dto, ChargeSonderfreigabeItem bo)
        {

        }

        private static void FillFromDataContainerChildren(Mandant man, ChargeSonderfreigabenDataContainer dto, ChargeSonderfreigabeItem bo)
        {

        }

        #endregion
    }
}
