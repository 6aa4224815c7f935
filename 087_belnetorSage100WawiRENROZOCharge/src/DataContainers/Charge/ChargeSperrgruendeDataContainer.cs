/*
 * Maps a ChargeSperrgrundItem (a block reason) to and from this DataContainer. The write path,
 * FillDto, needs the Mandant to look up the user descriptions for the blocking and releasing
 * users. The read path, FillBoIntern, restores the key from the KeyValue and then from the field
 * itself. All public entry points go through these two cores, which log any exception and rethrow
 * it.
 */
using System;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.RealTimeData;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common.Utilities;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataContainers.Charge
{
    public class ChargeSperrgruendeDataContainer : DataContainer
    {
        #region Fields 

        /// <summary>
        /// Sperrgrund is both the key field and the container field that holds the reason number.
        /// </summary>
        internal const string KeyField1 = "Sperrgrund";
        internal const string KeyField2 = "";
        internal const string KeyField3 = "";

        #endregion Fields

        public ChargeSperrgruendeDataContainer()
        {
        }

        public ChargeSperrgruendeDataContainer(DataContainer dc) : base(dc)
        {
        }

        /// <summary>
        /// The Mandant is required here, because filling the container looks up security users
        /// through man.MainDevice.
        /// </summary>
        public static ChargeSperrgruendeDataContainer ToDataContainer(Mandant man, ChargeSperrgrundItem item)
        {
            var dc = new ChargeSperrgruendeDataContainer();
            dc.FillDataContainer(man, item);
            return dc;
        }
        
        public void FillDataContainer(Mandant man, ChargeSperrgrundItem bo)
        {
            FillDto(man, this, bo);
        }
        public static void FillDataContainer(Mandant man, ChargeSperrgruendeDataContainer dto, ChargeSperrgrundItem bo)
        {
            FillDto(man, dto, bo);
        }

        public ChargeSperrgrundItem FromDataContainer(Mandant man)
        {
            var bo = new ChargeSperrgrundItem();
            FillBoIntern(man, bo, this);

            return bo;
        }
        public static void FillBo(Mandant man, ChargeSperrgrundItem bo, ChargeSperrgruendeDataContainer dto)
        {
            FillBoIntern(man, bo, dto);
        }


        #region core

        private static void FillDto(Mandant man, ChargeSperrgruendeDataContainer dto, ChargeSperrgrundItem bo)
        {
            try
            {
                var clientInfos = bo.Bag;
                DataContainerHelper.ClientInfosToContainer(ref clientInfos, dto);

                // The key value carries Sperrgrund twice, and FillBoIntern reads back only the
                // first decoded key.
                dto.KeyValue = DataContainerHelper.EncodeKeys(bo.Sperrgrund.ToString(), bo.Sperrgrund.ToString());

                // When the item has no Timestamp, eight zero bytes are encoded, so the container
                // still has a VersionStamp.
                dto.VersionStamp = bo.Timestamp != null
                    ? ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode()
                    : ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();
                  
                dto.Fill(KeyField1, bo.Sperrgrund);
                dto.Fill("Bezeichnung", bo.Bezeichnung);
                dto.Fill("GesperrtDatum", bo.GesperrtDatum.ToNullableDateTime());
                dto.Fill("GesperrtBearbeiter", bo.GesperrtBearbeiter);
                // The user is looked up by the GesperrtBearbeiter value. The ?. operator writes
                // null when GetItem returns null. These description fields are written only and
                // are not read back by FillBoIntern.
                dto.Fill("GesperrtBearbeiterSecurityDescription", man.MainDevice.Entities.USysSecurityUser.GetItem(bo.GesperrtBearbeiter)?.DescriptionValue );
                dto.Fill("FreigabeDatum", bo.FreigabeDatum.ToNullableDateTime());
                dto.Fill("FreigabeBearbeiter", bo.FreigabeBearbeiter);
                dto.Fill("FreigabeBearbeiterSecurityDescription", man.MainDevice.Entities.USysSecurityUser.GetItem(bo.FreigabeBearbeiter)?.DescriptionValue );
                dto.Fill("Massnahme", bo.Massnahme);
                dto.Fill("Kommentar", bo.Kommentar);
                // The blocked flag is stored as the text "-1" or "0" and read back through
                // ToBoolean.
                dto.Fill("IstGesperrt", bo.IstGesperrt ? "-1" : "0");

                FillDataContainerChildren(dto, bo);
            }
            catch (Exception ex)
            {
                TraceLog.LogError(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
                throw;
            }
        }

        private static void FillBoIntern(Mandant man, ChargeSperrgrundItem bo, ChargeSperrgruendeDataContainer dto)
        {
            try
            {
                var clientInfos = bo.Bag;
                DataContainerHelper.ContainerToClientInfos(ref clientInfos, dto);

                // Sperrgrund is first taken from the decoded key and then replaced when the field
                // exists, so the field wins; for example, key "5" with field 7 gives 7.
                var keys = DataContainerHelper.DecodeKeys(dto.KeyValue);
                if (keys != null)
                {
                    bo.Sperrgrund = keys[0].ToInt32();
                }

                if (dto.VersionStamp != null) bo.Timestamp = ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());

                if (dto.ContainsField(KeyField1)) bo.Sperrgrund = dto[KeyField1].ToInt32();
                // Unlike Sperrgrund, these fields are read without a ContainsField check.
                bo.Bezeichnung = dto["Bezeichnung"].SafeConvertToString();
                bo.GesperrtDatum = dto["GesperrtDatum"].ToNullableDateTime();
                bo.GesperrtBearbeiter = dto["GesperrtBearbeiter"].SafeConvertToString();
                bo.FreigabeDatum = dto["FreigabeDatum"].ToNullableDateTime();
                bo.FreigabeBearbeiter = dto["FreigabeBearbeiter"].SafeConvertToString();
                bo.Massnahme = dto["Massnahme"].SafeConvertToString();
                bo.Kommentar = dto["Kommentar"].SafeConvertToString();
                bo.IstGesperrt = dto["IstGesperrt"].ToBoolean();
                
                FillFromDataContainerChildren(man, dto, bo);
            }
            catch (Exception ex)
            {
                // Logs message and stack trace, then rethrows the same exception unchanged.
                TraceLog.LogError(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
                throw;
            }
        }





        #endregion core

        #region DataContainer Children

        private static void FillDataContainerChildren(ChargeSperrgruendeDataContainer dto, ChargeSperrgrundItem bo)
        {
        }

        private static void FillFromDataContainerChildren(Mandant man, ChargeSperrgruendeDataContainer dto, ChargeSperrgrundItem bo)
        {
        }
        #endregion DataContainer Children
    }
}
