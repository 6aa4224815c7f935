/*
 * Maps a single per-Mandant settings record between the RealTimeData DataContainer format and
 * GrundlagenItem business objects, with GrundlagenManager doing the reading and writing. Create,
 * Update and Execute all follow the same path: FillBo copies the request container into a fresh
 * GrundlagenItem, manager.Update writes it, manager.GetItem reads the record back, and FillDto
 * overwrites the request container with that result. GetItem and GetTemplate only read and map.
 * Each call builds its own manager from the base-class Mandant, so no state is kept between
 * requests. Delete and GetList only log a warning.
 */
using System;
using System.Data.SqlClient;

using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Data;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using Renlarex.OfficeLine.Shared.RealTimeData;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataContainers;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataServices
{
	/// <summary>
	/// Data service for the settings record; the three child lists (VK and EK document types, stock
	/// movement types) travel inside the parent container as named child sets.
	/// </summary>
	public class GrundlagenDataService : DataServiceBase
	{
		/// <summary>
		/// Writes the record from the request and returns the request container refilled from the
		/// stored state. There is no try/catch here, so an exception from the mapping or the
		/// manager reaches the caller instead of becoming a NotFound or ServerError result.
		/// </summary>
		public override DataActionResult<DataContainer> Create(DataActionRequest<DataContainer> request)
		{
			GrundlagenItem bo = new GrundlagenItem();
			GrundlagenManager manager = new GrundlagenManager(Mandant);
			FillBo(bo, request.Data);
	
			// Reading the item back after the write means the returned container holds what the
			// manager stores, including its VersionStamp, rather than the values that were sent.
			manager.Update(bo);
			bo = manager.GetItem();
	
			FillDto(request.Data, bo);
			return DataActionResult.Succeeded(request.Data);

		}

		/// <summary>
		/// Deletion is not offered: the call logs a warning and returns null rather than a
		/// DataActionResult.
		/// </summary>
		public override Renlarex.Core.Data.DataActionResult Delete(Renlarex.Shared.RealTimeData.Common.DataActionRequest request)
		{
			TraceLog.LogWarning("GrundlagenDataService.Delete wird nicht unterstützt!");
			return null;
		}

		/// <summary>
		/// The request data is always mapped into a business object, but only the method name
		/// "GrundlagenDataServiceExecuteSave" writes it.
		/// </summary>
		public override DataServiceExecuteResponse Execute(DataServiceExecuteRequest request)
		{
			GrundlagenItem bo = new GrundlagenItem();
			GrundlagenManager manager = new GrundlagenManager(Mandant);
			FillBo(bo, request.Data);
			// Any other method name falls through with no write. The request data then passes
			// through FillBo and FillDto unchanged, apart from a UuidValue being generated where
			// it was empty.
			switch (request.MethodName)
			{
				case "GrundlagenDataServiceExecuteSave":
					manager.Update(bo);
					bo = manager.GetItem();
				
					break;
			}
			// Runs for every method name. After a save it carries the reloaded item; otherwise it
			// carries the object built from the request.
			FillDto(request.Data, bo);
			return DataServiceExecuteResponse.SuccessResponse(request.Data);
		}

		/// <summary>
		/// Reads the record through the manager, which takes no key argument, and returns it as a
		/// new container. A DataNotFoundException becomes NotFound; any other exception is logged
		/// and returned as ServerError.
		/// </summary>
		public override DataActionResult<DataContainer> GetItem(DataActionRequest request)
		{
			DataContainer dto = new DataContainer();
			GrundlagenItem bo = new GrundlagenItem();
			GrundlagenManager manager = new GrundlagenManager(Mandant);
			try
			{

				// The object created two lines above is replaced here; only the manager's result
				// is mapped.
				bo = manager.GetItem();
				FillDto(dto, bo);
				return DataActionResult.Succeeded(dto);
			}
			catch (DataNotFoundException ex)
			{
				TraceLog.LogException(ex);
				return DataActionResult.NotFound<DataContainer>();
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				return DataActionResult.ServerError<DataContainer>(ex);
			}
			
		}

		/// <summary>
		/// Lists are not offered: the call logs a warning and returns null.
		/// </summary>
		public override DataActionResult<DataContainerSet> GetList(DataActionRequest request)
		{
			TraceLog.LogWarning("GrundlagenDataService.GetList wird nicht unterstützt!");
			return null;
		}

		/// <summary>
		/// The template is the currently stored record, read and mapped exactly as in GetItem, not
		/// a blank container.
		/// </summary>
		public override DataActionResult<DataContainer> GetTemplate(DataActionRequest request)
		{
			DataContainer dto = new DataContainer();
			GrundlagenManager manager = new GrundlagenManager(Mandant);
			try
			{

				GrundlagenItem bo = manager.GetItem();
				FillDto(dto, bo);
				return DataActionResult.Succeeded(dto);
			}
			catch (DataNotFoundException ex)
			{
				TraceLog.LogException(ex);
				return DataActionResult.NotFound<DataContainer>();
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				return DataActionResult.ServerError<DataContainer>(ex);
			}
		}

		/// <summary>
		/// If the metadata is a DataStructure that contains a "Mandant" field, Mandant is made the
		/// first primary-key field. Otherwise the metadata is left untouched.
		/// </summary>
		public override void PrepareMetadata(DataObjectBase rawMetadata)
		{
			DataStructure metadata = rawMetadata as DataStructure;
			if (metadata != null)
			{
				if (!string.IsNullOrEmpty("Mandant"))
				{
					// TryGetItem yields null when the field is missing, and the primary key is
					// then left as it was.
					DataFieldObjectBase field = metadata.Fields.TryGetItem("Mandant");
					if (field != null)
					{
						metadata.PrimaryKeyField1 = "Mandant";
					}
				}
			}
		}

		/// <summary>
		/// Optimistic concurrency: the stored record is loaded first, and its VersionStamp must
		/// equal the one in the request before anything is written.
		/// </summary>
		public override Renlarex.Core.Data.DataActionResult<DataContainer> Update(Renlarex.Shared.RealTimeData.Common.DataActionRequest<DataContainer> request)
		{
			GrundlagenManager manager = new GrundlagenManager(Mandant);
			try
			{
				GrundlagenItem bo = manager.GetItem();
				// For example, if another client saved in the meantime, the stored stamp no longer
				// matches the caller's stamp. The caller then gets a Concurrency result carrying
				// the current data, and nothing is written.
				if (bo.VersionStamp != request.VersionStamp)
				{
					// GetItem is called with the update request to fetch the current state for the
					// Concurrency result. That result is returned even if the re-read itself ends
					// in NotFound or ServerError.
					return DataActionResult.Concurrency(GetItem(request).Data);
				}
				// The loaded item is used only for the version check. The object that gets written
				// is built purely from the request, so any field the request leaves out keeps the
				// default of a new GrundlagenItem, not the stored value.
				bo = new GrundlagenItem();
				FillBo(bo, request.Data);
				
				manager.Update(bo);
				// Reloads after the write so that the response carries the stamp and values the
				// manager now holds.
				bo = manager.GetItem();
				
				FillDto(request.Data, bo);
				return DataActionResult.Succeeded(request.Data);
			}
			catch (DataNotFoundException ex)
			{
				TraceLog.LogException(ex);
				return DataActionResult.NotFound<DataContainer>();
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				return DataActionResult.ServerError<DataContainer>(ex);
			}
		}
		#region Mapping BusinessObject 
		/// <summary>
		/// Entry point for business object to container mapping; it delegates to the Grundlagen
		/// mapping, which also handles the child lists.
		/// </summary>
		private static void FillDto(DataContainer dto, GrundlagenItem bo)
		{
			FillDtoGrundlagen(dto, bo);
		}
		
		 /// <summary>
		 /// Entry point for container to business object mapping; it fills the given object in
		 /// place.
		 /// </summary>
		 private static void FillBo(GrundlagenItem bo, DataContainer dto)
		{
			FillBoDGrundlagen(bo, dto);
		}
		#endregion
		
		#region Mapping Grundlagen
		/// <summary>
		/// Copies key, Uuid, VersionStamp, every scalar setting, and the three child lists into the
		/// container under field names that match the property names.
		/// </summary>
		private static void FillDtoGrundlagen(DataContainer dto, GrundlagenItem bo)
		{
			dto.KeyValue = bo.KeyValue;
			// An item without a Uuid receives a new GUID string. It is written to the business
			// object as well, so bo and dto leave this method with the same value.
			if (string.IsNullOrEmpty(bo.UuidValue))
			{
				bo.UuidValue = Guid.NewGuid().ToString();
			}
			dto.UuidValue = bo.UuidValue;
			dto.VersionStamp = bo.VersionStamp;
			dto.Fill("Mandant", bo.Mandant);
			dto.Fill("MandantBezeichnung", bo.MandantBezeichnung);
			dto.Fill("EANLandeskennzahl", bo.EANLandeskennzahl);
			dto.Fill("ILNBetriebsnummer", bo.ILNBetriebsnummer);
			dto.Fill("KundeVKPreis", bo.KundeVKPreis);
			dto.Fill("ReportPrinterDefinition", bo.ReportPrinterDefinition);
			dto.Fill("EtikettendruckSofort", bo.EtikettendruckSofort);
			dto.Fill("FreieChargeneingabe", bo.FreieChargeneingabe);
			dto.Fill("EtikettenOhneNachfrageEK", bo.EtikettenOhneNachfrageEK);
			dto.Fill("EtikettenanzahlAenderbarEK", bo.EtikettenanzahlAenderbarEK);
			dto.Fill("ChargeSerienNrBeruecksichtigenEK", bo.ChargeSerienNrBeruecksichtigenEK);
			dto.Fill("HerstellerRFIDReader", bo.HerstellerRFIDReader);
			dto.Fill("AnschlussRFIDReader", bo.AnschlussRFIDReader);
			dto.Fill("RS232Port", bo.RS232Port);
			dto.Fill("PreiseAusVKBeleg", bo.PreiseAusVKBeleg);
			dto.Fill("EtikettenOhneNachfrageVK", bo.EtikettenOhneNachfrageVK);
			dto.Fill("EtikettenanzahlAenderbarVK", bo.EtikettenanzahlAenderbarVK);
			dto.Fill("ChargeSerienNrBeruecksichtigenVK", bo.ChargeSerienNrBeruecksichtigenVK);
			dto.Fill("HandelsstuecklistenAufloesen", bo.HandelsstuecklistenAufloesen);
			dto.Fill("EtikettenOhneNachfrageLager", bo.EtikettenOhneNachfrageLager);
			dto.Fill("EtikettenanzahlAenderbarLager", bo.EtikettenanzahlAenderbarLager);
			dto.Fill("ChargeSerienNrBeruecksichtigenLager", bo.ChargeSerienNrBeruecksichtigenLager);
			dto.Fill("EtikettenOhneNachfragePPS", bo.EtikettenOhneNachfragePPS);
			dto.Fill("EtikettenanzahlAenderbarPPS", bo.EtikettenanzahlAenderbarPPS);
			dto.Fill("EtikettendruckModusPPS", bo.EtikettendruckModusPPS);
			dto.Fill("EtikettendruckFertigmeldungPPS", bo.EtikettendruckFertigmeldungPPS);
			dto.Fill("EANNummerEntsprichtRVBEAN", bo.EANNummerEntsprichtRVBEAN);
			dto.Fill("EtikettenPalAssi", bo.EtikettenPalAssi);
			dto.Fill("ErwEanNummernSucheArtikelsuche", bo.ErwEanNummernSucheArtikelsuche);
			
			// Each child list becomes a RowSet with one Row per item. A null collection yields an
			// empty RowSet rather than none.
			var dsetGrundlagenBelegartenVK = new RowSet();
            if (bo.BelegartenVK != null)
            {
                foreach (GrundlagenBelegartenItem siblingBO in bo.BelegartenVK)
                {
                    Row siblingDTO = new Row();
                    FillDtoGrundlagenBelegarten(siblingDTO, siblingBO);
                    dsetGrundlagenBelegartenVK.Add(siblingDTO);
                }
            }
            // SetChild runs whether or not the list was null, so every mapped container carries
            // all three child sets, possibly empty.
            dto.SetChild(dsetGrundlagenBelegartenVK, "GrundlagenBelegartenVK");
			
			var dsetGrundlagenBelegartenEK = new RowSet();
            if (bo.BelegartenEK != null)
            {
                foreach (GrundlagenBelegartenItem siblingBO in bo.BelegartenEK)
                {
                    Row siblingDTO = new Row();
                    FillDtoGrundlagenBelegarten(siblingDTO, siblingBO);
                    dsetGrundlagenBelegartenEK.Add(siblingDTO);
                }
            }
            dto.SetChild(dsetGrundlagenBelegartenEK, "GrundlagenBelegartenEK");
			
			var dsetGrundlagenLagerbewegungsarten = new RowSet();
            if (bo.Lagerbewegungsarten != null)
            {
                foreach (GrundlagenLagerbewegungsartenItem siblingBO in bo.Lagerbewegungsarten)
                {
                    Row siblingDTO = new Row();
                    FillDtoGrundlagenLagerbewegungsarten(siblingDTO, siblingBO);
                    dsetGrundlagenLagerbewegungsarten.Add(siblingDTO);
                }
            }
            dto.SetChild(dsetGrundlagenLagerbewegungsarten, "GrundlagenLagerbewegungsarten");
		}
		
		#endregion
		
		#region Mapping GrundlagenBelegarten
		
		/// <summary>
		/// Maps one VK or EK document-type entry into a row. Both lists use this same mapping, and
		/// a missing Uuid is filled in the same way as for the parent.
		/// </summary>
		private static void FillDtoGrundlagenBelegarten(DataContainer dto, GrundlagenBelegartenItem bo)
		{
			dto.KeyValue = bo.KeyValue;
			if (string.IsNullOrEmpty(bo.UuidValue))
			{
				bo.UuidValue = Guid.NewGuid().ToString();
			}
			dto.UuidValue = bo.UuidValue;
			dto.VersionStamp = bo.VersionStamp;
			dto.Fill("Mandant", bo.Mandant);
			dto.Fill("Kennzeichen", bo.Kennzeichen);
			dto.Fill("Bezeichnung", bo.Bezeichnung);
			dto.Fill("MitEtikettierung", bo.MitEtikettierung);
			dto.Fill("MitEtikettierungRFID", bo.MitEtikettierungRFID);
			dto.Fill("MitPostetikett", bo.MitPostetikett);
		}
		
		#endregion
		
		#region Mapping GrundlagenLagerbewegungsarten
		
		/// <summary>
		/// Maps one stock-movement-type entry into a row. It fills in a missing Uuid the same way
		/// as for the parent, and it has no MitPostetikett field, unlike the document-type entries.
		/// </summary>
		private static void FillDtoGrundlagenLagerbewegungsarten(DataContainer dto, GrundlagenLagerbewegungsartenItem bo)
		{
			dto.KeyValue = bo.KeyValue;
			if (string.IsNullOrEmpty(bo.UuidValue))
			{
				bo.UuidValue = Guid.NewGuid().ToString();
			}
			dto.UuidValue = bo.UuidValue;
			dto.VersionStamp = bo.VersionStamp;
			dto.Fill("Mandant", bo.Mandant);
			dto.Fill("Bewegungsart", bo.Bewegungsart);
			dto.Fill("Bezeichnung", bo.Bezeichnung);
			dto.Fill("MitEtikettierung", bo.MitEtikettierung);
			dto.Fill("MitEtikettierungRFID", bo.MitEtikettierungRFID);
		}
		
		#endregion
		
		#region Mapping GrundlagenItem
		
		/// <summary>
		/// Key, Uuid and VersionStamp are always copied. Each other field is copied only if the
		/// container holds it, so a container with just "Mandant" and "RS232Port" leaves every
		/// other setting at the object's existing value.
		/// </summary>
		private static void FillBoDGrundlagen(GrundlagenItem bo, DataContainer dto)
		{
			bo.KeyValue = dto.KeyValue;
			bo.UuidValue = dto.UuidValue;
			bo.VersionStamp = dto.VersionStamp;
			// The parent Mandant is converted with ToInt16, while the child mappings convert
			// Mandant with ToInt32.
			if (dto.ContainsField("Mandant")) bo.Mandant = Conversion.ToInt16(dto["Mandant"]);
			if (dto.ContainsField("MandantBezeichnung")) bo.MandantBezeichnung = Conversion.ToString(dto["MandantBezeichnung"], true);
			if (dto.ContainsField("EANLandeskennzahl")) bo.EANLandeskennzahl = Conversion.ToString(dto["EANLandeskennzahl"], true);
			if (dto.ContainsField("ILNBetriebsnummer")) bo.ILNBetriebsnummer = Conversion.ToString(dto["ILNBetriebsnummer"], true);
			if (dto.ContainsField("KundeVKPreis")) bo.KundeVKPreis = Conversion.ToString(dto["KundeVKPreis"], true);
			if (dto.ContainsField("ReportPrinterDefinition")) bo.ReportPrinterDefinition = Conversion.ToInt32(dto["ReportPrinterDefinition"]);
			if (dto.ContainsField("EtikettendruckSofort")) bo.EtikettendruckSofort = Conversion.ToInt32(dto["EtikettendruckSofort"]);
			if (dto.ContainsField("FreieChargeneingabe")) bo.FreieChargeneingabe = Conversion.ToInt32(dto["FreieChargeneingabe"]);
			if (dto.ContainsField("EtikettenOhneNachfrageEK")) bo.EtikettenOhneNachfrageEK = Conversion.ToInt32(dto["EtikettenOhneNachfrageEK"]);
			if (dto.ContainsField("EtikettenanzahlAenderbarEK")) bo.EtikettenanzahlAenderbarEK = Conversion.ToInt32(dto["EtikettenanzahlAenderbarEK"]);
			if (dto.ContainsField("ChargeSerienNrBeruecksichtigenEK")) bo.ChargeSerienNrBeruecksichtigenEK = Conversion.ToInt32(dto["ChargeSerienNrBeruecksichtigenEK"]);
			if (dto.ContainsField("HerstellerRFIDReader")) bo.HerstellerRFIDReader = Conversion.ToString(dto["HerstellerRFIDReader"], true);
			if (dto.ContainsField("AnschlussRFIDReader")) bo.AnschlussRFIDReader = Conversion.ToString(dto["AnschlussRFIDReader"], true);
			if (dto.ContainsField("RS232Port")) bo.RS232Port = Conversion.ToString(dto["RS232Port"], true);
			if (dto.ContainsField("PreiseAusVKBeleg")) bo.PreiseAusVKBeleg = Conversion.ToInt32(dto["PreiseAusVKBeleg"]);
			if (dto.ContainsField("EtikettenOhneNachfrageVK")) bo.EtikettenOhneNachfrageVK = Conversion.ToInt32(dto["EtikettenOhneNachfrageVK"]);
			if (dto.ContainsField("EtikettenanzahlAenderbarVK")) bo.EtikettenanzahlAenderbarVK = Conversion.ToInt32(dto["EtikettenanzahlAenderbarVK"]);
			if (dto.ContainsField("ChargeSerienNrBeruecksichtigenVK")) bo.ChargeSerienNrBeruecksichtigenVK = Conversion.ToInt32(dto["ChargeSerienNrBeruecksichtigenVK"]);
			if (dto.ContainsField("HandelsstuecklistenAufloesen")) bo.HandelsstuecklistenAufloesen = Conversion.ToInt32(dto["HandelsstuecklistenAufloesen"]);
			if (dto.ContainsField("EtikettenOhneNachfrageLager")) bo.EtikettenOhneNachfrageLager = Conversion.ToInt32(dto["EtikettenOhneNachfrageLager"]);
			if (dto.ContainsField("EtikettenanzahlAenderbarLager")) bo.EtikettenanzahlAenderbarLager = Conversion.ToInt32(dto["EtikettenanzahlAenderbarLager"]);
			if (dto.ContainsField("ChargeSerienNrBeruecksichtigenLager")) bo.ChargeSerienNrBeruecksichtigenLager = Conversion.ToInt32(dto["ChargeSerienNrBeruecksichtigenLager"]);
			if (dto.ContainsField("EtikettenOhneNachfragePPS")) bo.EtikettenOhneNachfragePPS = Conversion.ToInt32(dto["EtikettenOhneNachfragePPS"]);
			if (dto.ContainsField("EtikettenanzahlAenderbarPPS")) bo.EtikettenanzahlAenderbarPPS = Conversion.ToInt32(dto["EtikettenanzahlAenderbarPPS"]);
			if (dto.ContainsField("EtikettendruckModusPPS")) bo.EtikettendruckModusPPS = Conversion.ToInt32(dto["EtikettendruckModusPPS"]);
			if (dto.ContainsField("EtikettendruckFertigmeldungPPS")) bo.EtikettendruckFertigmeldungPPS = Conversion.ToInt32(dto["EtikettendruckFertigmeldungPPS"]);
			if (dto.ContainsField("EANNummerEntsprichtRVBEAN")) bo.EANNummerEntsprichtRVBEAN = Conversion.ToString(dto["EANNummerEntsprichtRVBEAN"], true);
			if (dto.ContainsField("EtikettenPalAssi")) bo.EtikettenPalAssi = Conversion.ToInt32(dto["EtikettenPalAssi"]);
			if (dto.ContainsField("ErwEanNummernSucheArtikelsuche")) bo.ErwEanNummernSucheArtikelsuche = Conversion.ToInt32(dto["ErwEanNummernSucheArtikelsuche"]);
			// A child set that is missing, or is not a DataContainerSet, is skipped, and the
			// matching list on the object stays as it was.
			DataContainerSet dsetGrundlagenBelegartenVK = dto.GetChild("GrundlagenBelegartenVK") as DataContainerSet;
			if (dsetGrundlagenBelegartenVK != null)
			{
				foreach (DataContainer dtoChild in dsetGrundlagenBelegartenVK)
				{
					GrundlagenBelegartenItem siblingBO = new GrundlagenBelegartenItem();
					FillBoGrundlagenBelegarten(siblingBO, dtoChild);
					// Entries are appended to the object's existing list. This requires
					// BelegartenVK, BelegartenEK and Lagerbewegungsarten to be non-null on the
					// GrundlagenItem passed in; the callers here always pass a newly created one.
					bo.BelegartenVK.Add(siblingBO);
				}
			}
			
			DataContainerSet dsetGrundlagenBelegartenEK = dto.GetChild("GrundlagenBelegartenEK") as DataContainerSet;
			if (dsetGrundlagenBelegartenEK != null)
			{
				foreach (DataContainer dtoChild in dsetGrundlagenBelegartenEK)
				{
					GrundlagenBelegartenItem siblingBO = new GrundlagenBelegartenItem();
					FillBoGrundlagenBelegarten(siblingBO, dtoChild);
					bo.BelegartenEK.Add(siblingBO);
				}
			}
			
			DataContainerSet dsetGrundlagenLagerbewegungsarten = dto.GetChild("GrundlagenLagerbewegungsarten") as DataContainerSet;
			if (dsetGrundlagenLagerbewegungsarten != null)
			{
				foreach (DataContainer dtoChild in dsetGrundlagenLagerbewegungsarten)
				{
					GrundlagenLagerbewegungsartenItem siblingBO = new GrundlagenLagerbewegungsartenItem();
					FillBoGrundlagenLagerbewegungsarten(siblingBO, dtoChild);
					bo.Lagerbewegungsarten.Add(siblingBO);
				}
			}
		}
		
		#endregion
		
		#region Mapping GrundlagenBelegarten
		
		/// <summary>
		/// Fills a document-type entry from one row. Key and Uuid are copied but VersionStamp is
		/// not, and fields absent from the row keep the entry's defaults.
		/// </summary>
		private static void FillBoGrundlagenBelegarten(GrundlagenBelegartenItem bo, DataContainer dto)
		{
			bo.KeyValue = dto.KeyValue;
			bo.UuidValue = dto.UuidValue;
			// Text fields here pass false as the second Conversion.ToString argument, whereas the
			// parent mapping passes true.
			if (dto.ContainsField("Mandant")) bo.Mandant = Conversion.ToInt32(dto["Mandant"]);
			if (dto.ContainsField("Kennzeichen")) bo.Kennzeichen = Conversion.ToString(dto["Kennzeichen"], false);
			if (dto.ContainsField("Bezeichnung")) bo.Bezeichnung = Conversion.ToString(dto["Bezeichnung"], false);
			if (dto.ContainsField("MitEtikettierung")) bo.MitEtikettierung = Conversion.ToInt32(dto["MitEtikettierung"]);
			if (dto.ContainsField("MitEtikettierungRFID")) bo.MitEtikettierungRFID = Conversion.ToInt32(dto["MitEtikettierungRFID"]);
			if (dto.ContainsField("MitPostetikett")) bo.MitPostetikett = Conversion.ToInt32(dto["MitPostetikett"]);
		}
		
		#endregion
		
		#region Mapping GrundlagenLagerbewegungsarten
		
		/// <summary>
		/// Fills a stock-movement-type entry from one row under the same rules as the document-type
		/// entries: key and Uuid are copied, no VersionStamp, and only the fields present in the
		/// row.
		/// </summary>
		private static void FillBoGrundlagenLagerbewegungsarten(GrundlagenLagerbewegungsartenItem bo, DataContainer dto)
		{
			bo.KeyValue = dto.KeyValue;
			bo.UuidValue = dto.UuidValue;
			if (dto.ContainsField("Mandant")) bo.Mandant = Conversion.ToInt32(dto["Mandant"]);
			if (dto.ContainsField("Bewegungsart")) bo.Bewegungsart = Conversion.ToString(dto["Bewegungsart"], false);
			if (dto.ContainsField("Bezeichnung")) bo.Bezeichnung = Conversion.ToString(dto["Bezeichnung"], false);
			if (dto.ContainsField("MitEtikettierung")) bo.MitEtikettierung = Conversion.ToInt32(dto["MitEtikettierung"]);
			if (dto.ContainsField("MitEtikettierungRFID")) bo.MitEtikettierungRFID = Conversion.ToInt32(dto["MitEtikettierungRFID"]);
		}
		
		#endregion
	}
}
