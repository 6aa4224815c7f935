/*
 * Maps a ChargeVerpackungVOrderItem, a weighing record with gross, tare, net and deviation values,
 * to and from this DataContainer. FillDto writes the key, version stamp and every field.
 * FillBoIntern restores Id from the key and then from the field, and reads the rest with nullable
 * readers where the item uses nullable numbers. Unlike the other containers, the client number
 * travels as a field of the item itself, not from the passed Mandant. Both cores log any exception
 * and rethrow it.
 */
using System;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.RealTimeData;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common.Utilities;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataContainers.Charge
{
    public class ChargeVerpackungVOrderDataContainer : DataContainer
    {
        #region Fields 

        /// <summary>
        /// "Id" names both the key field and the container field for the record's Id.
        /// </summary>
        internal const string KeyField1 = "Id";
        internal const string KeyField2 = "";
        internal const string KeyField3 = "";

        #endregion Fields

        public ChargeVerpackungVOrderDataContainer()
        {
        }

        public ChargeVerpackungVOrderDataContainer(DataContainer dc) : base(dc)
        {
        }
        
        public static ChargeVerpackungVOrderDataContainer ToDataContainer(ChargeVerpackungVOrderItem item)
        {
            var dc = new ChargeVerpackungVOrderDataContainer();
            dc.FillDataContainer(item);
            return dc;
        }
        
        public void FillDataContainer(ChargeVerpackungVOrderItem bo)
        {
            FillDto(this, bo);
        }
        public static void FillDataContainer(ChargeVerpackungVOrderDataContainer dto, ChargeVerpackungVOrderItem bo)
        {
            FillDto(dto, bo);
        }

        public ChargeVerpackungVOrderItem FromDataContainer(Mandant man)
        {
            var bo = new ChargeVerpackungVOrderItem();
            FillBoIntern(man, bo, this);

            return bo;
        }
        public static void FillBo(Mandant man, ChargeVerpackungVOrderItem bo, ChargeVerpackungVOrderDataContainer dto)
        {
            FillBoIntern(man, bo, dto);
        }


        #region core

        private static void FillDto(ChargeVerpackungVOrderDataContainer dto, ChargeVerpackungVOrderItem bo)
        {
            try
            {
                var clientInfos = bo.Bag;
                DataContainerHelper.ClientInfosToContainer(ref clientInfos, dto);

                // The key value holds only Id.
                dto.KeyValue = DataContainerHelper.EncodeKeys(bo.Id.ToString());

                // A missing Timestamp is replaced by eight zero bytes, so VersionStamp is always
                // set on the container.
                dto.VersionStamp = bo.Timestamp != null
                    ? ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode()
                    : ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();
                  
                dto.Fill(KeyField1, bo.Id);
                // The item's own Mandant is written as a field; no Mandant parameter is needed in
                // this direction.
                dto.Fill("Mandant", bo.Mandant);
                dto.Fill("OrderNo", bo.OrderNo);
                dto.Fill("MachineNo", bo.MachineNo);
                dto.Fill("ChargeNo", bo.ChargeNo);
                dto.Fill("Product_No", bo.Product_No);
                dto.Fill("Product_Name", bo.Product_Name);
                dto.Fill("Product_Target", bo.Product_Target);
                dto.Fill("Gross", bo.Gross);
                dto.Fill("Tare", bo.Tare);
                dto.Fill("Net", bo.Net);
                dto.Fill("Dev", bo.Dev);
                dto.Fill("Decimals", bo.Decimals);
                dto.Fill("Unit", bo.Unit);
                dto.Fill("Zone", bo.Zone);
                dto.Fill("Zeitpunkt", bo.Zeitpunkt);
                dto.Fill("AlibiNr", bo.AlibiNr);

                // Child mapping runs after all fields are written.
                FillDataContainerChildren(dto, bo);
            }
            catch (Exception ex)
            {
                TraceLog.LogError(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
                throw;
            }
        }

        private static void FillBoIntern(Mandant man, ChargeVerpackungVOrderItem bo, ChargeVerpackungVOrderDataContainer dto)
        {
            try
            {
                var clientInfos = bo.Bag;
                DataContainerHelper.ContainerToClientInfos(ref clientInfos, dto);

                // Id is set from the decoded key first. The line after the VersionStamp then reads
                // the Id field without a ContainsField check and overwrites it whenever that read
                // succeeds.
                var keys = DataContainerHelper.DecodeKeys(dto.KeyValue);
                if (keys != null)
                {
                    bo.Id = keys[0].ToInt32();
                }

                // VersionStamp is Base64-decoded and then converted back to the bytes of
                // Timestamp.
                if (dto.VersionStamp != null) bo.Timestamp = ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());

                bo.Id = dto[KeyField1].ToInt32();
                // Mandant is read from the container as Int16. The man parameter is passed only to
                // the child hook.
                bo.Mandant = dto["Mandant"].ToInt16();
                bo.OrderNo = dto["OrderNo"].SafeConvertToString();
                // The machine number, the weight values, Decimals and AlibiNr use nullable
                // readers, so values the container lacks come back as null.
                bo.MachineNo = dto.GetNullableInt32("MachineNo");
                bo.ChargeNo = dto["ChargeNo"].SafeConvertToString();
                bo.Product_No = dto["Product_No"].SafeConvertToString();
                bo.Product_Name = dto["Product_Name"].SafeConvertToString();
                bo.Product_Target = dto.GetNullableDecimal("Product_Target");
                bo.Gross = dto.GetNullableDecimal("Gross");
                bo.Tare = dto.GetNullableDecimal("Tare");
                bo.Net = dto.GetNullableDecimal("Net");
                bo.Dev = dto.GetNullableDecimal("Dev");
                bo.Decimals = dto.GetNullableInt32("Decimals");
                bo.Unit = dto["Unit"].SafeConvertToString();
                bo.Zone = dto["Zone"].SafeConvertToString();
                // Zeitpunkt stays a string in both directions; it is not parsed as a date.
                bo.Zeitpunkt = dto["Zeitpunkt"].SafeConvertToString();
                bo.AlibiNr = dto.GetNullableInt32("AlibiNr");
                
                FillFromDataContainerChildren(man, dto, bo);
            }
            catch (Exception ex)
            {
                // The exception is logged with its stack trace and rethrown to the caller.
                TraceLog.LogError(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
                throw;
            }
        }





        #endregion core

        #region DataContainer Children

        private static void FillDataContainerChildren(ChargeVerpackungVOrderDataContainer dto, ChargeVerpackungVOrderItem bo)
        {
        }

        private static void FillFromDataContainerChildren(Mandant man, ChargeVerpackungVOrderDataContainer dto, ChargeVerpackungVOrderItem bo)
        {
        }
        #endregion DataContainer Children
    }
}
