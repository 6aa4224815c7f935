/*
 * Maps a record with a storage place, article data, a quantity, a creation date and message texts
 * between its entity and a transport container. The ToDataContainer and FillDataContainer calls
 * lead to FillDto, which fills the container. FromDataContainer and FillBo lead to FillBoIntern,
 * which fills the entity. Both copy the client infos first, then the key, the version stamp and
 * the plain fields, and end with the empty child hooks. The key holds RueckmeldungId, which
 * FillDto also writes under the field name BuchungsId. Any exception is logged and rethrown.
 */
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using System;
using System.Diagnostics;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers.Versandeinheiten
{
	public class VersandeinheitRueckmeldungenDataContainer : DataContainer
	{
		// primary key infos
		internal const string KeyField1  = "BuchungsId";
		internal const string KeyField2  = "";
		internal const string KeyField3  = "";

		public VersandeinheitRueckmeldungenDataContainer()
		{
			
		}

		public VersandeinheitRueckmeldungenDataContainer(DataContainer dc)
			:base(dc)
		{
		}


		/// <summary>
		/// Creates and fills a fresh container; filling in this direction needs no Mandant.
		/// </summary>
		public static VersandeinheitRueckmeldungenDataContainer ToDataContainer(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitRueckmeldungenItem item)
		{
			var dc = new VersandeinheitRueckmeldungenDataContainer();
			dc.FillDataContainer(item);
			return dc;
		}	

		public void FillDataContainer(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitRueckmeldungenItem bo)
		{
			FillDto(this, bo);
		}

		public static void FillDataContainer(VersandeinheitRueckmeldungenDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitRueckmeldungenItem bo)
		{
			FillDto(dto, bo);
		}

		public belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitRueckmeldungenItem FromDataContainer(Mandant man)
		{
			var bo = new belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitRueckmeldungenItem();
            FillBoIntern(man, bo, this);
            return bo;
		}	

		public static void FillBo(Mandant man, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitRueckmeldungenItem bo, VersandeinheitRueckmeldungenDataContainer dto)
		{
			FillBoIntern(man, bo, dto);
		}

		static void FillDto(VersandeinheitRueckmeldungenDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitRueckmeldungenItem bo)
		{
			try
			{
				// set the client infos for the datacontainer
				var bag = bo.Bag;
				DataContainerHelper.ClientInfosToContainer(ref bag, dto);

				// fill the primary key
				dto.KeyValue = DataContainerHelper.EncodeKeys(
					bo.RueckmeldungId == 0 ? new [] { "0" } : new [] { bo.RueckmeldungId.ToString() });
                // RueckmeldungId 12 encodes as the single key "12", and 0 encodes as "0".
                // FillBoIntern parses key[0] back with ToInt32. A null Timestamp becomes a new
                // eight-byte array, so FillDto always sets VersionStamp.
                dto.VersionStamp = bo.Timestamp != null ? ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode() : ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();

				// primitive type properties
				// key fields are normally just filled with default values
				dto.Fill(KeyField1, bo.RueckmeldungId);
				// KeyField1 is "BuchungsId", so the line above stores RueckmeldungId under that
				// name. FillBoIntern restores RueckmeldungId from the key alone and never reads
				// that field. FillBoIntern reads each name below back under the same string.
				dto.Fill("FaBelId", bo.FaBelId);
                dto.Fill("Typ", bo.Typ);
                dto.Fill("PlatzId", bo.PlatzId);
                dto.Fill("Lagerplatz", bo.Lagerplatz);
                dto.Fill("Artikelnummer", bo.Artikelnummer);
                // ArtikelnummerShow is a second copy of Artikelnummer that FillBoIntern does not
                // read back.
                dto.Fill("ArtikelnummerShow", bo.Artikelnummer);
                dto.Fill("AuspraegungId", bo.AuspraegungId);
                dto.Fill("ArtikelMatchcode", bo.ArtikelMatchcode);
                dto.Fill("AuspraegungText", bo.AuspraegungText);
                dto.Fill("Menge", bo.Menge);
                dto.Fill("Lagermengeneinheit", bo.Lagermengeneinheit);
                // DezimalstellenLager travels as MengeLagerNks, and both methods use that name.
                dto.Fill("MengeLagerNks", bo.DezimalstellenLager);
                // DatumErstellt goes through ToNullableDateTime in both directions.
                dto.Fill("DatumErstellt", Conversion.ToNullableDateTime(bo.DatumErstellt));
                dto.Fill("Meldung", bo.Meldung);
                dto.Fill("Text", bo.Text);
                dto.Fill("Status", bo.Status);



                // now fill any container children
                FillDataContainerChildren(dto, bo);
			}
			catch (Exception ex)
			{
				// Logs the message and stack trace, then a bare throw rethrows the original
				// exception with its stack trace.
				TraceLog.Logger.Error(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
				throw;
			}
		}
		
		static void FillBoIntern(Mandant man, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitRueckmeldungenItem bo, VersandeinheitRueckmeldungenDataContainer dto)
		{
			try
			{
				// set the client infos for the business object
				var bag = bo.Bag;
				DataContainerHelper.ContainerToClientInfos(ref bag, dto);

				// fill primary key(s)
				var key = DataContainerHelper.DecodeKeys(dto.KeyValue);
				// Applied only if decoding gives at least one element: the key "12" sets
				// RueckmeldungId to 12. Otherwise RueckmeldungId keeps the value of the new
				// entity.
				if (key != null && key.Length >= 1)
				{
					bo.RueckmeldungId = Conversion.ToInt32(key[0]);
				}

				// fill any other properties except the primary key fields
                if (dto.VersionStamp != null) bo.Timestamp = ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());
                // The Timestamp line above changes the entity only when the container carries a
                // stamp. The plain fields follow, each converted from the name that FillDto wrote.
                bo.FaBelId = Conversion.ToInt32(dto["FaBelId"]);
                bo.Typ = Conversion.ToInt16(dto["Typ"]);
                bo.PlatzId = Conversion.ToInt32(dto["PlatzId"]);
                bo.Lagerplatz = Conversion.ToString(dto["Lagerplatz"]);
                bo.Artikelnummer = Conversion.ToString(dto["Artikelnummer"]);
                bo.AuspraegungId = Conversion.ToInt32(dto["AuspraegungId"]);
                bo.ArtikelMatchcode = Conversion.ToString(dto["ArtikelMatchcode"]);
                bo.AuspraegungText = Conversion.ToString(dto["AuspraegungText"]);
                bo.Menge = Conversion.ToDecimal(dto["Menge"]);
                bo.Lagermengeneinheit = Conversion.ToString(dto["Lagermengeneinheit"]);
                bo.DezimalstellenLager = Conversion.ToInt16(dto["MengeLagerNks"]);
                bo.DatumErstellt = Conversion.ToNullableDateTime(dto["DatumErstellt"]);
                bo.Meldung = Conversion.ToString(dto["Meldung"]);
                bo.Text = Conversion.ToString(dto["Text"]);
                bo.Status = Conversion.ToInt16(dto["Status"]);

                // now fill any container children
                FillFromDataContainerChildren(man, dto, bo);
            }
            catch (Exception ex)
            {
                // Logs and rethrows with the original stack trace, as FillDto does.
                TraceLog.Logger.Error(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
                throw;
            }
        }

		/// <summary>
		/// Empty child hooks; both directions call them last, after the key, the stamp and all
		/// plain fields.
		/// </summary>
		static void FillDataContainerChildren(VersandeinheitRueckmeldungenDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitRueckmeldungenItem bo)
		{
			// child collections
		}

		static void FillFromDataContainerChildren(Mandant man, VersandeinheitRueckmeldungenDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitRueckmeldungenItem bo)
		{
			// child collections
		}
	}
}
