/*
 * Maps a record with source and target storage places, article data and two quantities with their
 * units between its entity and a transport container, in both directions. The ToDataContainer and
 * FillDataContainer calls lead to FillDto, and FromDataContainer and FillBo lead to FillBoIntern.
 * Each of the two copies the client infos first, then the BuchungsId key, the version stamp and
 * the plain fields under string names, and ends with the empty child hooks. FillBoIntern reads
 * back the names that FillDto writes, so those names must stay the same in both methods. Any
 * exception is logged and rethrown.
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
	public class VersandeinheitLagerbewegungenDataContainer : DataContainer
	{
		// primary key infos
		internal const string KeyField1  = "BuchungsId";
		internal const string KeyField2  = "";
		internal const string KeyField3  = "";

		public VersandeinheitLagerbewegungenDataContainer()
		{
			
		}

		public VersandeinheitLagerbewegungenDataContainer(DataContainer dc)
			:base(dc)
		{
		}


		/// <summary>
		/// Builds a fresh container; unlike the reading direction, filling the container needs no
		/// Mandant.
		/// </summary>
		public static VersandeinheitLagerbewegungenDataContainer ToDataContainer(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitLagerbewegungenItem item)
		{
			var dc = new VersandeinheitLagerbewegungenDataContainer();
			dc.FillDataContainer(item);
			return dc;
		}	

		public void FillDataContainer(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitLagerbewegungenItem bo)
		{
			FillDto(this, bo);
		}

		public static void FillDataContainer(VersandeinheitLagerbewegungenDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitLagerbewegungenItem bo)
		{
			FillDto(dto, bo);
		}

		public belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitLagerbewegungenItem FromDataContainer(Mandant man)
		{
			// The entity is created without a Mandant; FillBoIntern uses the Mandant only to pass
			// it to the child hook.
			var bo = new belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitLagerbewegungenItem();
            FillBoIntern(man, bo, this);
            return bo;
		}	

		public static void FillBo(Mandant man, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitLagerbewegungenItem bo, VersandeinheitLagerbewegungenDataContainer dto)
		{
			FillBoIntern(man, bo, dto);
		}

		static void FillDto(VersandeinheitLagerbewegungenDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitLagerbewegungenItem bo)
		{
			try
			{
				// set the client infos for the datacontainer
				var bag = bo.Bag;
				DataContainerHelper.ClientInfosToContainer(ref bag, dto);

				// fill the primary key
				dto.KeyValue = DataContainerHelper.EncodeKeys(
					bo.BuchungsId == 0 ? new [] { "0" } : new [] { bo.BuchungsId.ToString() });
                // BuchungsId 4711 encodes as the single key "4711", and 0 encodes as "0", the same
                // text ToString gives. FillBoIntern parses key[0] back with ToInt32. A null
                // Timestamp is replaced by a new eight-byte array, so this method always sets
                // VersionStamp.
                dto.VersionStamp = bo.Timestamp != null ? ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode() : ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();

				// primitive type properties
				// key fields are normally just filled with default values
				dto.Fill(KeyField1, bo.BuchungsId);
				// Each name from here on is read back by FillBoIntern under the same string, so
				// renaming it on one side only breaks the round trip for that field.
				dto.Fill("LagerjobId", bo.LagerjobId);
                dto.Fill("HerkunftsLpKennung", bo.HerkunftsLpKennung);
                dto.Fill("HerkunftsLagerplatz", bo.HerkunftsLagerplatz);
                dto.Fill("ZielLpKennung", bo.ZielLpKennung);
                dto.Fill("ZielLagerplatz", bo.ZielLagerplatz);
                dto.Fill("Bewegungsdatum", Conversion.ToNullableDateTime(bo.Bewegungsdatum));
                dto.Fill("Bewegungsart", bo.Bewegungsart);
                dto.Fill("Bestandswirkung", bo.Bestandswirkung);
                dto.Fill("Status", bo.Status);
                dto.Fill("Artikelnummer", bo.Artikelnummer);
                // ArtikelnummerShow gets a second copy of Artikelnummer. FillBoIntern reads only
                // Artikelnummer, so this copy does not flow back into the entity.
                dto.Fill("ArtikelnummerShow", bo.Artikelnummer);
                dto.Fill("AuspraegungId", bo.AuspraegungId);
                dto.Fill("ArtikelMatchcode", bo.ArtikelMatchcode);
                dto.Fill("AuspraegungText", bo.AuspraegungText);
                dto.Fill("MengeBasis", bo.MengeBasis);
                dto.Fill("MengeLager", bo.MengeLager);
                dto.Fill("Basismengeneinheit", bo.Basismengeneinheit);
                // The decimal-place counts travel under MengeBasisNks and MengeLagerNks rather
                // than under their property names, and FillBoIntern reads the same two keys.
                dto.Fill("MengeBasisNks", bo.DezimalstellenBasis);
                dto.Fill("Lagermengeneinheit", bo.Lagermengeneinheit);
                dto.Fill("MengeLagerNks", bo.DezimalstellenLager);



                // now fill any container children
                FillDataContainerChildren(dto, bo);
			}
			catch (Exception ex)
			{
				// Logs the message and stack trace, then a bare throw rethrows the original
				// exception unchanged to the caller.
				TraceLog.Logger.Error(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
				throw;
			}
		}
		
		static void FillBoIntern(Mandant man, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitLagerbewegungenItem bo, VersandeinheitLagerbewegungenDataContainer dto)
		{
			try
			{
				// set the client infos for the business object
				var bag = bo.Bag;
				// Client infos go back to the entity before any key or field is set.
				DataContainerHelper.ContainerToClientInfos(ref bag, dto);

				// fill primary key(s)
				var key = DataContainerHelper.DecodeKeys(dto.KeyValue);
				// The key is applied only if decoding gives at least one element: the key "4711"
				// sets BuchungsId to 4711. Without a key, BuchungsId keeps the value the new
				// entity started with.
				if (key != null && key.Length >= 1)
				{
					bo.BuchungsId = Conversion.ToInt32(key[0]);
				}

				// fill any other properties except the primary key fields
                if (dto.VersionStamp != null) bo.Timestamp = ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());
                // The Timestamp line above replaces the entity's stamp only when the container has
                // one, so a null VersionStamp leaves it untouched. Each conversion below reads the
                // name that FillDto wrote.
                bo.LagerjobId = Conversion.ToInt32(dto["LagerjobId"]);
                bo.HerkunftsLpKennung = Conversion.ToInt32(dto["HerkunftsLpKennung"]);
                bo.HerkunftsLagerplatz = Conversion.ToString(dto["HerkunftsLagerplatz"]);
                bo.ZielLpKennung = Conversion.ToInt32(dto["ZielLpKennung"]);
                bo.ZielLagerplatz = Conversion.ToString(dto["ZielLagerplatz"]);
                bo.Bewegungsdatum = Conversion.ToDateTime(dto["Bewegungsdatum"]);
                bo.Bewegungsart = Conversion.ToString(dto["Bewegungsart"]);
                bo.Bestandswirkung = Conversion.ToInt16(dto["Bestandswirkung"]);
                bo.Status = Conversion.ToInt16(dto["Status"]);
                bo.Artikelnummer = Conversion.ToString(dto["Artikelnummer"]);
                bo.AuspraegungId = Conversion.ToInt32(dto["AuspraegungId"]);
                bo.ArtikelMatchcode = Conversion.ToString(dto["ArtikelMatchcode"]);
                bo.AuspraegungText = Conversion.ToString(dto["AuspraegungText"]);
                bo.MengeBasis = Conversion.ToDecimal(dto["MengeBasis"]);
                bo.MengeLager = Conversion.ToDecimal(dto["MengeLager"]);
                bo.Basismengeneinheit = Conversion.ToString(dto["Basismengeneinheit"]);
                bo.DezimalstellenBasis = Conversion.ToInt16(dto["MengeBasisNks"]);
                bo.Lagermengeneinheit = Conversion.ToString(dto["Lagermengeneinheit"]);
                bo.DezimalstellenLager = Conversion.ToInt16(dto["MengeLagerNks"]);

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
		/// Empty child hooks; both directions call them last, so child copying added here sees all
		/// plain fields already set.
		/// </summary>
		static void FillDataContainerChildren(VersandeinheitLagerbewegungenDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitLagerbewegungenItem bo)
		{
			// child collections
		}

		static void FillFromDataContainerChildren(Mandant man, VersandeinheitLagerbewegungenDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitLagerbewegungenItem bo)
		{
			// child collections
		}
	}
}
