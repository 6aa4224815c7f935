/*
 * Converts ChargeVerpackungVStatistikItem business objects to and from a DataContainer keyed on
 * Id. The public ToDataContainer and FillDataContainer entry points all lead to FillDto, and
 * FromDataContainer and FillBo lead to FillBoIntern, so each direction keeps its field mapping in
 * one place. FillDto copies the item's client infos, encodes Id as the container key, stores the
 * timestamp Base64-encoded as VersionStamp and writes each statistics field under its own name.
 * FillBoIntern reverses these steps. Both log any exception with its stack trace through TraceLog
 * and rethrow it.
 */
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using System;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataContainers.Charge
{
	/// <summary>
	/// Container for one statistics item whose only key part is Id, so KeyValue holds a single
	/// encoded string.
	/// </summary>
	public class ChargeVerpackungVStatistikDataContainer : DataContainer
	{
		/// <summary>
		/// The same field name serves as the Id column when writing in FillDto and when reading in
		/// FillBoIntern.
		/// </summary>
		internal const string KeyField1 = "Id";
		internal const string KeyField2 = "";
		internal const string KeyField3 = "";

		public ChargeVerpackungVStatistikDataContainer() : base() {}
		public ChargeVerpackungVStatistikDataContainer(DataContainer dc) : base(dc) {}

		/// <summary>
		/// Creates a new container and fills it through FillDto; the instance and static
		/// FillDataContainer overloads fill an existing container the same way.
		/// </summary>
		public static ChargeVerpackungVStatistikDataContainer ToDataContainer(ChargeVerpackungVStatistikItem item)
		{
			var ret = new ChargeVerpackungVStatistikDataContainer();
			ret.FillDataContainer(item);
			return ret;
		}

		public void FillDataContainer(ChargeVerpackungVStatistikItem bo)
		{
			FillDto(this, bo);
		}

		public static void FillDataContainer(ChargeVerpackungVStatistikDataContainer dto, ChargeVerpackungVStatistikItem bo)
		{
			FillDto(dto, bo);
		}

		/// <summary>
		/// Creates a fresh item and fills it through FillBoIntern; man is only passed on to
		/// FillFromDataContainerChildren.
		/// </summary>
		public ChargeVerpackungVStatistikItem FromDataContainer(Mandant man)
		{
			var bo = new ChargeVerpackungVStatistikItem();
			FillBoIntern(man, bo, this);
			return bo;
		}

		public static void FillBo(Mandant man, ChargeVerpackungVStatistikItem bo, ChargeVerpackungVStatistikDataContainer dto)
		{
			FillBoIntern(man, bo, dto);
		}
		
		private static void FillDto(ChargeVerpackungVStatistikDataContainer dto, ChargeVerpackungVStatistikItem bo)
		{
			try{
				var bag = bo.Bag;
				// Client infos from the item's Bag go into the container before the key and the
				// fields are written.
				DataContainerHelper.ClientInfosToContainer(ref bag, dto);
				
				// Id is the single key part, so Id 42 is encoded from the array {"42"}.
				dto.KeyValue = DataContainerHelper.EncodeKeys(new string[] { bo.Id.ToString() });
				// A null Timestamp is replaced by eight zero bytes, so a VersionStamp string is
				// produced in both cases.
				dto.VersionStamp = (bo.Timestamp != null) ? ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode() : ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();

				dto.Fill(KeyField1, bo.Id);
				dto.Fill("Mandant", bo.Mandant);
				dto.Fill("OrderNo", bo.OrderNo);
				dto.Fill("MachineNo", bo.MachineNo);
				dto.Fill("ChargeNo", bo.ChargeNo);
				dto.Fill("Product_No", bo.Product_No);
				dto.Fill("Product_Name", bo.Product_Name);
				dto.Fill("Product_Target", bo.Product_Target);
				dto.Fill("Tare", bo.Tare);
				dto.Fill("Taremode", bo.Taremode);
				dto.Fill("TU1", bo.TU1);
				dto.Fill("TU2", bo.TU2);
				dto.Fill("TO1", bo.TO1);
				dto.Fill("TO2", bo.TO2);
				dto.Fill("Decimals", bo.Decimals);
				dto.Fill("Unit", bo.Unit);
				dto.Fill("TU1P", bo.TU1P);
				dto.Fill("TU2P", bo.TU2P);
				dto.Fill("TU1Cnt", bo.TU1Cnt);
				dto.Fill("TU2Cnt", bo.TU2Cnt);
				dto.Fill("OKCnt", bo.OKCnt);
				dto.Fill("TO1Cnt", bo.TO1Cnt);
				dto.Fill("TO2Cnt", bo.TO2Cnt);
				dto.Fill("TotCnt", bo.TotCnt);
				dto.Fill("TotWgt", bo.TotWgt);
				dto.Fill("Average", bo.Average);
				dto.Fill("Sigma", bo.Sigma);
				dto.Fill("MaxWgt", bo.MaxWgt);
				dto.Fill("MinWgt", bo.MinWgt);
				dto.Fill("Result", bo.Result);
				dto.Fill("NVCnt", bo.NVCnt);

				// Runs after all scalar fields are written; its body is empty, so no nested data
				// is added.
				FillDataContainerChildren(dto, bo);
			} catch(Exception ex) {
				TraceLog.LogError(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
				// A bare throw rethrows the same exception with its original stack trace after
				// logging.
				throw;
			}
		}

		private static void FillBoIntern(Mandant man, ChargeVerpackungVStatistikItem bo, ChargeVerpackungVStatistikDataContainer dto)
		{
			try{
				var bag = bo.Bag;
				DataContainerHelper.ContainerToClientInfos(ref bag, dto);

				// When decoding gives keys, Id is first taken from the first key part.
				var keys = DataContainerHelper.DecodeKeys(dto.KeyValue);
				if (keys != null)
				{
					bo.Id = ConversionHelper.ToInt32(keys[0]);
				}

				if (dto.VersionStamp != null) bo.Timestamp = ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());
				// This replaces the Id read from the key, so the Id field wins when both exist; it
				// is read without a ContainsField check.
				bo.Id = Conversion.ToInt32(dto[KeyField1]);
				bo.Mandant = Conversion.ToInt16(dto["Mandant"]);
				bo.OrderNo = Conversion.ToString(dto["OrderNo"], false);
				bo.MachineNo = dto.GetNullableInt32("MachineNo");
				bo.ChargeNo = Conversion.ToString(dto["ChargeNo"], false);
				bo.Product_No = Conversion.ToString(dto["Product_No"], false);
				bo.Product_Name = Conversion.ToString(dto["Product_Name"], false);
				bo.Product_Target = dto.GetNullableDecimal("Product_Target");
				bo.Tare = dto.GetNullableDecimal("Tare");
				bo.Taremode = dto.GetNullableInt32("Taremode");
				bo.TU1 = dto.GetNullableDecimal("TU1");
				bo.TU2 = dto.GetNullableDecimal("TU2");
				bo.TO1 = dto.GetNullableDecimal("TO1");
				bo.TO2 = dto.GetNullableDecimal("TO2");
				bo.Decimals = dto.GetNullableInt32("Decimals");
				bo.Unit = Conversion.ToString(dto["Unit"], false);
				bo.TU1P = dto.GetNullableDecimal("TU1P");
				bo.TU2P = dto.GetNullableDecimal("TU2P");
				bo.TU1Cnt = dto.GetNullableInt32("TU1Cnt");
				bo.TU2Cnt = dto.GetNullableInt32("TU2Cnt");
				bo.OKCnt = dto.GetNullableInt32("OKCnt");
				bo.TO1Cnt = dto.GetNullableInt32("TO1Cnt");
				bo.TO2Cnt = dto.GetNullableInt32("TO2Cnt");
				bo.TotCnt = dto.GetNullableInt32("TotCnt");
				// NVCnt is read with the other counts although FillDto writes it last; fields are
				// looked up by name, so their order does not matter.
				bo.NVCnt = dto.GetNullableInt32("NVCnt");

				bo.TotWgt = dto.GetNullableDecimal("TotWgt");
				bo.Average = dto.GetNullableDecimal("Average");
				bo.Sigma = dto.GetNullableDecimal("Sigma");
				bo.MaxWgt = dto.GetNullableDecimal("MaxWgt");
				bo.MinWgt = dto.GetNullableDecimal("MinWgt");
				bo.Result = Conversion.ToString(dto["Result"], false);

				FillFromDataContainerChildren(man, dto, bo);
			} catch(Exception ex) {
				TraceLog.LogError(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
				throw;
			}
		}

		private static void FillDataContainerChildren(ChargeVerpackungVStatistikDataContainer dto, ChargeVerpackungVStatistikItem bo)
		{
		}

		private static void FillFromDataContainerChildren(Mandant man, ChargeVerpackungVStatistikDataContainer dto, ChargeVerpackungVStatistikItem bo)
		{
		}
	}
}
