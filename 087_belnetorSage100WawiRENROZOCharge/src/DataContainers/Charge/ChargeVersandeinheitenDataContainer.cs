/*
 * Converts ChargeVersandeinheitenItem business objects to and from a DataContainer whose composite
 * key is Versandeinheit, Belegjahr and StID. The public entry points lead to FillDto for item to
 * container and to FillBoIntern for container to item. FillDto writes client infos, the three-part
 * key, a Base64 VersionStamp and each field, with the flags stored as "-1" or "0" strings.
 * FillBoIntern first takes the key parts from KeyValue, then lets each named field that the
 * container holds override them, so a container with only some fields changes only those
 * properties. Errors in either direction are logged with their stack trace and rethrown.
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
	/// The key parts are encoded and decoded in the order Versandeinheit, Belegjahr, StID, matching
	/// key indexes 0, 1 and 2.
	/// </summary>
	public class ChargeVersandeinheitenDataContainer : DataContainer
	{
		internal const string KeyField1 = "Versandeinheit";
		internal const string KeyField2 = "Belegjahr";
		internal const string KeyField3 = "StID";

		public ChargeVersandeinheitenDataContainer() : base() {}
		public ChargeVersandeinheitenDataContainer(DataContainer dc) : base(dc) {}

		public static ChargeVersandeinheitenDataContainer ToDataContainer(ChargeVersandeinheitenItem item)
		{
			var ret = new ChargeVersandeinheitenDataContainer();
			ret.FillDataContainer(item);
			return ret;
		}

		public void FillDataContainer(ChargeVersandeinheitenItem bo)
		{
			FillDto(this, bo);
		}

		public static void FillDataContainer(ChargeVersandeinheitenDataContainer dto, ChargeVersandeinheitenItem bo)
		{
			FillDto(dto, bo);
		}

		public ChargeVersandeinheitenItem FromDataContainer(Mandant man)
		{
			var bo = new ChargeVersandeinheitenItem();
			FillBoIntern(man, bo, this);
			return bo;
		}

		public static void FillBo(Mandant man, ChargeVersandeinheitenItem bo, ChargeVersandeinheitenDataContainer dto)
		{
			FillBoIntern(man, bo, dto);
		}
		
		private static void FillDto(ChargeVersandeinheitenDataContainer dto, ChargeVersandeinheitenItem bo)
		{
			try{
				var bag = bo.Bag;
				DataContainerHelper.ClientInfosToContainer(ref bag, dto);
				
				// Versandeinheit 0 yields the key parts {"", "", "0"} and drops Belegjahr and
				// StId. Versandeinheit 1234 with Belegjahr 5 and StId 7 yields {"1234", "5", "7"}.
				dto.KeyValue = DataContainerHelper.EncodeKeys(bo.Versandeinheit == 0 ? new string[] { string.Empty, string.Empty, "0" } : new string[] { bo.Versandeinheit.ToString(), bo.Belegjahr.ToString(), bo.StId.ToString() });
				// A null Timestamp falls back to eight zero bytes before encoding, so VersionStamp
				// is set in both cases.
				dto.VersionStamp = (bo.Timestamp != null) ? ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode() : ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();

				// A zero or negative Versandeinheit is written as null, and a positive one is
				// written as text through ConversionHelper.ToString.
				dto.Fill(KeyField1, bo.Versandeinheit > 0 ? ConversionHelper.ToString(bo.Versandeinheit, true) : null);
				dto.Fill(KeyField2, bo.Belegjahr);
				dto.Fill(KeyField3, bo.StId);
				dto.Fill("PalID", bo.PalId);
				dto.Fill("VersandeinheitFormatiert", bo.VersandeinheitFormatiert);
				dto.Fill("VaterVersandeinheitFormatiert", bo.VaterVersandeinheitFormatiert);
				dto.Fill("Herstellungsdatum", Conversion.ToNullableDateTime(bo.Herstellungsdatum, false));
				dto.Fill("LagerplatzID", bo.LagerplatzId);
				dto.Fill("Lagerplatz", bo.Lagerplatz);
				// A null FreigabeStatus is stored as 0, so reading it back gives 0 rather than
				// null.
				dto.Fill("FreigabeStatus", bo.FreigabeStatus ?? 0);
				dto.Fill("FreigabeDatum", Conversion.ToNullableDateTime(bo.FreigabeDatum, false));
				dto.Fill("Grund", bo.Grund);
				dto.Fill("Menge", bo.Menge);
				dto.Fill("Mengeneinheit", bo.Mengeneinheit);
				dto.Fill("MengeCharge", bo.MengeCharge);
				dto.Fill("MengeBasis", bo.MengeBasis);
				dto.Fill("MengeBasisEinheit", bo.MengeBasisEinheit);
				dto.Fill("MengeBasisNks", bo.MengeBasisNks);
				dto.Fill("GUID", bo.Guid);
				// Flags are written as "-1" for true and "0" for false; FillBoIntern turns them
				// back with Conversion.ToBoolean.
				dto.Fill("IstInBestand", bo.IstInBestand ? "-1" : "0");
				dto.Fill("IstGeloescht", bo.IstGeloescht ? "-1" : "0");
				dto.Fill("Aktiv", bo.Aktiv ? "-1" : "0");

				FillDataContainerChildren(dto, bo);
			} catch(Exception ex) {
				TraceLog.LogError(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
				throw;
			}
		}

		private static void FillBoIntern(Mandant man, ChargeVersandeinheitenItem bo, ChargeVersandeinheitenDataContainer dto)
		{
			try{
				var bag = bo.Bag;
				DataContainerHelper.ContainerToClientInfos(ref bag, dto);

				// KeyValue must decode to at least three parts when it decodes at all; the parts
				// are read by index in the order FillDto encoded them.
				var keys = DataContainerHelper.DecodeKeys(dto.KeyValue);
				if (keys != null)
				{
					bo.Versandeinheit = Conversion.ToInt64(keys[0]);
					bo.Belegjahr = ConversionHelper.ToInt16(keys[1]);
					bo.StId = ConversionHelper.ToInt32(keys[2]);
				}

				if (dto.VersionStamp != null) bo.Timestamp = ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());
				// Only fields present in the container override the values taken from the key. A
				// container with a KeyValue but no Versandeinheit field keeps the value from
				// keys[0], and absent fields leave the item's properties unchanged.
				if (dto.ContainsField(KeyField1)) bo.Versandeinheit = Conversion.ToInt64(dto[KeyField1]);
				if (dto.ContainsField(KeyField2)) bo.Belegjahr = Conversion.ToInt16(dto[KeyField2]);
				if (dto.ContainsField(KeyField3)) bo.StId = Conversion.ToInt32(dto[KeyField3]);
				if (dto.ContainsField("PalID")) bo.PalId = Conversion.ToInt32(dto["PalID"]);
				if (dto.ContainsField("VersandeinheitFormatiert")) bo.VersandeinheitFormatiert = Conversion.ToString(dto["VersandeinheitFormatiert"], false);
				if (dto.ContainsField("VaterVersandeinheitFormatiert")) bo.VaterVersandeinheitFormatiert = Conversion.ToString(dto["VaterVersandeinheitFormatiert"], false);
				if (dto.ContainsField("Herstellungsdatum")) bo.Herstellungsdatum = Conversion.ToNullableDateTime(dto["Herstellungsdatum"], false);
				if (dto.ContainsField("LagerplatzID")) bo.LagerplatzId = Conversion.ToInt32(dto["LagerplatzID"]);
				if (dto.ContainsField("Lagerplatz")) bo.Lagerplatz = Conversion.ToString(dto["Lagerplatz"], false);
				if (dto.ContainsField("FreigabeStatus")) bo.FreigabeStatus = Conversion.ToInt16(dto["FreigabeStatus"]);
				if (dto.ContainsField("FreigabeDatum")) bo.FreigabeDatum = Conversion.ToNullableDateTime(dto["FreigabeDatum"], false);
				if (dto.ContainsField("Grund")) bo.Grund = Conversion.ToString(dto["Grund"], false);
				if (dto.ContainsField("Menge")) bo.Menge = Conversion.ToDecimal(dto["Menge"], false);
				if (dto.ContainsField("Mengeneinheit")) bo.Mengeneinheit = Conversion.ToString(dto["Mengeneinheit"], false);
				if (dto.ContainsField("MengeCharge")) bo.MengeCharge = Conversion.ToDecimal(dto["MengeCharge"], false);
				if (dto.ContainsField("MengeBasis")) bo.MengeBasis = Conversion.ToDecimal(dto["MengeBasis"], false);
				if (dto.ContainsField("MengeBasisEinheit")) bo.MengeBasisEinheit = Conversion.ToString(dto["MengeBasisEinheit"], false);
				if (dto.ContainsField("MengeBasisNks")) bo.MengeBasisNks = Conversion.ToInt16(dto["MengeBasisNks"]);
				if (dto.ContainsField("GUID")) bo.Guid = Conversion.ToString(dto["GUID"], false);
				// Unlike the fields above, the three flags are read without a ContainsField check.
				bo.IstInBestand = Conversion.ToBoolean(dto["IstInBestand"]);
				bo.IstGeloescht = Conversion.ToBoolean(dto["IstGeloescht"]);
				bo.Aktiv = Conversion.ToBoolean(dto["Aktiv"]);

				// Runs after all scalar fields are read; its body is empty, so man is not used for
				// nested data.
				FillFromDataContainerChildren(man, dto, bo);
			} catch(Exception ex) {
				TraceLog.LogError(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
				// The exception is logged with its stack trace and rethrown unchanged to the
				// caller.
				throw;
			}
		}

		private static void FillDataContainerChildren(ChargeVersandeinheitenDataContainer dto, ChargeVersandeinheitenItem bo)
		{
		}

		private static void FillFromDataContainerChildren(Mandant man, ChargeVersandeinheitenDataContainer dto, ChargeVersandeinheitenItem bo)
		{
		}
	}
}
