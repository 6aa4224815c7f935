/*
 * Converts Historie records between the real-time data layer's DataContainer form and the business
 * container items, and serves data service requests on them. Incoming DTOs go through FillBo into
 * a HistorieContainerItem with its position list. A HistorieManager, built for the tenant,
 * connection and mode, loads or prepares positions. HistorieContainerHelper.Merge combines those
 * positions with the item, and FillDto turns the result back into a DataContainer for the
 * response. Execute dispatches on the request's method name, while GetItem and GetTemplate load
 * through Prepare; the three key field names are shared by the DTO mapping and PrepareMetadata.
 */
using System;
using System.Linq;

using Renlarex.Core.Data;
using Renlarex.Core.Tools.Diagnostics;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Utilities;

using belnetor.Artikelschnellerfassung.valreLio;
using belnetor.Artikelschnellerfassung.abaEnum;

using belnetor.Sage100.Integration.Logging;

using ConversionHelper = Renlarex.Core.Tools.ConversionHelper;
using StringExtensions = Renlarex.Core.Tools.StringExtensions;
using Entities = belnetor.Artikelschnellerfassung.Entities;
using BusinessLogic = belnetor.Sage100.Wawi.Artikelschnellerfassung.BusinessLogic;

namespace belnetor.Sage100.Wawi.Artikelschnellerfassung.RealTimeData.DataService
{
    /// <summary>
    /// Each public method builds its own item and manager objects, so no Historie data is held in
    /// fields between calls; the only fields are string constants.
    /// </summary>
    public class HistorieDataService : DataServiceBase
    {
        //
        // static
        //
        #region private static

        private const string KeyField1 = "HistorieModus";
        /// <summary>
        /// The three KeyField names serve both as DTO field names in the fill methods and, in this
        /// order, as primary key fields 1 to 3 in PrepareMetadata; GetItem reads the decoded key
        /// parts in the same order.
        /// </summary>
        private const string KeyField2 = "A0Empfaenger";
        private const string KeyField3 = "ConnID";
        private const string UuidTag = "$uuid";
        private const string IsDirtyTag = "IsDirty";
        private const string IsSelectedTag = "IsSelected";
        private const string IsDeletedTag = "IsDeleted";
        private const string IsTemporarySavedTag = "IsTemporarySaved";

        #endregion

        #region FillDto

        /// <summary>
        /// Entry point for the DTO direction; it only delegates to FillDtoHistorie, which also
        /// fills the nested positions.
        /// </summary>
        private static void FillDto(DataContainer dto, HistorieContainerItem bo)
        {
            FillDtoHistorie(dto, bo);
        }

        /// <summary>
        /// Copies key, UUID and version stamp, then the header fields, then rebuilds the position
        /// child set from the item's position list.
        /// </summary>
        private static void FillDtoHistorie(DataContainer dto, HistorieContainerItem bo)
        {
            dto.KeyValue = bo.KeyValue;
            if (string.IsNullOrEmpty(bo.UuidValue))
            {
                // A missing UUID is generated and also written back to the item, so later fills of
                // the same item object reuse it instead of creating a new one.
                bo.UuidValue = Guid.NewGuid().ToString();
            }
            dto.UuidValue = bo.UuidValue;
            dto.VersionStamp = bo.VersionStamp;

            dto.Fill("Mandant", bo.Mandant);
            dto.Fill(KeyField3, bo.ConnID);
            dto.Fill(KeyField1, bo.HistorieModus);
            dto.Fill(KeyField2, bo.A0Empfaenger);
            dto.Fill("Liefertermin", bo.Liefertermin);
            dto.Fill("ZielBelegartEK", bo.ZielBelegartEK);
            dto.Fill("ZielBelegartVK", bo.ZielBelegartVK);
            dto.Fill("IstDirty", bo.IstDirty);
            dto.Fill("Anzahl", bo.Anzahl);
            dto.Fill("Sortierung", bo.Sortierung);
            dto.Fill("FilterArtikelnummer", bo.FilterArtikelnummer);
            dto.Fill("FilterArtikelMatchcode", bo.FilterArtikelMatchcode);
            // The filter date is written as dd.MM.yyyy text. When it converts to the same value as
            // a null input, the helper's default date is written instead; FillBoHistorie reads
            // blank text and two fixed sentinel dates back as null.
            if (ConversionHelper.ToDateTime(bo.FilterBelegdatum) != ConversionHelper.ToDateTime(null))
                dto.Fill("FilterBelegdatum", ConversionHelper.ToDateTime(bo.FilterBelegdatum).ToString("dd.MM.yyyy"));
            else
                dto.Fill("FilterBelegdatum", ConversionHelper.ToDateTime(null).ToString("dd.MM.yyyy"));

            // Positions are copied into a fresh set; with a null position list the child is still
            // set, just empty.
            DataContainerSet dtoHistoriePositionenContainer
                = new DataContainerSet();
            if (bo.HistoriePositionenContainer != null)
            {
                foreach (var boHistoriePositionenContainerItem in bo.HistoriePositionenContainer)
                {
                    var dtoHistoriePositionenContainerItem
                        = new DataContainer();
                    FillDtoHistoriePositionen(dtoHistoriePositionenContainerItem, boHistoriePositionenContainerItem);
                    dtoHistoriePositionenContainer.Add(dtoHistoriePositionenContainerItem);
                }
            }
            // Removing an existing child first means a container that was filled before ends up
            // with only the current position set.
            if (dto.ContainsChild("HistoriePositionenContainer")) dto.RemoveChild("HistoriePositionenContainer");
            dto.SetChild(dtoHistoriePositionenContainer, "HistoriePositionenContainer");
        }

        /// <summary>
        /// Maps one position item to its DTO, generating a UUID on the item when it has none, the
        /// same way as for the header.
        /// </summary>
        private static void FillDtoHistoriePositionen(DataContainer dto, HistoriePosContainerItem bo)
        {
            dto.KeyValue = bo.KeyValue;
            if (string.IsNullOrEmpty(bo.UuidValue))
            {
                bo.UuidValue = Guid.NewGuid().ToString();
            }
            dto.UuidValue = bo.UuidValue;
            dto.VersionStamp = bo.VersionStamp;
            // Each position is marked Unchanged after filling, while the header container's state
            // is not set here.
            dto.State = DataContainerState.Unchanged;

            dto.Fill("Mandant", bo.Mandant);
            dto.Fill(KeyField3, bo.ConnID);
            dto.Fill("ID", bo.ID);
            dto.Fill("BelID", bo.BelID);
            dto.Fill(KeyField2, bo.A0Empfaenger);
            dto.Fill("A0Matchcode", bo.A0Matchcode);
            dto.Fill("Belegkennzeichen", bo.Belegkennzeichen);
            dto.Fill("Belegart", bo.Belegart);
            dto.Fill("Belegjahr", bo.Belegjahr);
            // Belegdatum uses the same dd.MM.yyyy text format that FillBoHistoriePositionen parses
            // back with ToDateTime.
            dto.Fill("Belegdatum", bo.Belegdatum.ToString("dd.MM.yyyy"));
            dto.Fill("Belegnummer", bo.Belegnummer);
            dto.Fill("Referenznummer", bo.Referenznummer);
            dto.Fill("BelPosID", bo.BelPosID);
            dto.Fill("Artikelnummer", bo.Artikelnummer);
            dto.Fill("ArtikelMatchcode", bo.ArtikelMatchcode);
            dto.Fill("AuspraegungID", bo.AuspraegungID);
            dto.Fill("VarianteText", bo.VarianteText);
            dto.Fill("Chargenpflicht", bo.Chargenpflicht);
            dto.Fill("Nachweispflicht", bo.Nachweispflicht);
            dto.Fill("Einzelpreis", bo.Einzelpreis);
            dto.Fill("EinzelpreisNKS", bo.EinzelpreisNKS);
            dto.Fill("Erfassungsart", bo.Erfassungsart);
            dto.Fill("Langtext", bo.Langtext);
            dto.Fill("Menge", bo.Menge);
            dto.Fill("MengeBasis", bo.MengeBasis);
            dto.Fill("Mengeart", bo.Mengeart);
            dto.Fill("MengeNKS", bo.MengeNKS);
            dto.Fill("Mengeneinheit", bo.Mengeneinheit);
            dto.Fill("MengeBasiseinheit", bo.MengeBasiseinheit);
            dto.Fill("UmrechnungsFaktorVK", bo.UmrechnungsFaktorVK);
            dto.Fill("UmrechnungsFaktorVPVK", bo.UmrechnungsFaktorVPVK);
            dto.Fill("WKZ", bo.WKZ);
            dto.Fill("MengeEingabe", bo.MengeEingabe);
            dto.Fill("MengeEingabeME", bo.MengeEingabeME);
            dto.Fill("MengeEingabeString", bo.MengeEingabeString);
            dto.Fill("MengeVP", bo.MengeVP);
            dto.Fill("MengeVPNKS", bo.MengeVPNKS);
            dto.Fill("MengeVPEinheit", bo.MengeVPEinheit);
            dto.Fill("MengeVPEingabe", bo.MengeVPEingabe);
            dto.Fill("MengeVPEingabeME", bo.MengeVPEingabeME);
            dto.Fill("MengeVPEingabeString", bo.MengeVPEingabeString);
            dto.Fill("MengenartNewPos", bo.MengenartNewPos);
        }

        #endregion

        #region FillBo

        /// <summary>
        /// Entry point for the BO direction; delegates to FillBoHistorie, which also reads the
        /// positions.
        /// </summary>
        private static void FillBo(HistorieContainerItem bo, DataContainer dto)
        {
            FillBoHistorie(bo, dto);
        }

        /// <summary>
        /// Key, UUID and version stamp are copied unconditionally; the header fields after them are
        /// read only when present.
        /// </summary>
        private static void FillBoHistorie(HistorieContainerItem bo, DataContainer dto)
        {
            bo.KeyValue = dto.KeyValue;
            bo.UuidValue = dto.UuidValue;
            bo.VersionStamp = dto.VersionStamp;
            // Every field is guarded by ContainsField, so a partial DTO only overwrites the fields
            // it carries and the rest keep the values of the new item.
            if (dto.ContainsField("Mandant")) bo.Mandant = dto["Mandant"].ToInt16();
            if (dto.ContainsField(KeyField3)) bo.ConnID = dto[KeyField3].ToInt32();
            if (dto.ContainsField(KeyField2)) bo.A0Empfaenger = dto[KeyField2].ToString(true);
            if (dto.ContainsField(KeyField1)) bo.HistorieModus = dto[KeyField1].ToInt16();
            if (dto.ContainsField("ZielBelegartEK")) bo.ZielBelegartEK = dto["ZielBelegartEK"].ToString(true);
            if (dto.ContainsField("ZielBelegartVK")) bo.ZielBelegartVK = dto["ZielBelegartVK"].ToString(true);
            if (dto.ContainsField("Liefertermin")) bo.Liefertermin = dto["Liefertermin"].ToDateTime(true);
            if (dto.ContainsField("IstDirty")) bo.IstDirty = dto["IstDirty"].ToBoolean();
            if (dto.ContainsField("Anzahl")) bo.Anzahl = dto["Anzahl"].ToInt32();
            if (dto.ContainsField("Sortierung")) bo.Sortierung = dto["Sortierung"].ToString(true);
            if (dto.ContainsField("FilterArtikelnummer")) bo.FilterArtikelnummer = dto["FilterArtikelnummer"].ToString(true);
            if (dto.ContainsField("FilterArtikelMatchcode")) bo.FilterArtikelMatchcode = dto["FilterArtikelMatchcode"].ToString(true);
            if (dto.ContainsField("FilterBelegdatum"))
            {
                // Blank text and either of the two fixed sentinel dates count as no filter, so the
                // manager later receives null rather than a placeholder date.
                if (!string.IsNullOrWhiteSpace(ConversionHelper.ToString(dto["FilterBelegdatum"])))
                {
                    bo.FilterBelegdatum = dto["FilterBelegdatum"].ToDateTime(true);
                    if (bo.FilterBelegdatum == "30.12.1899".ToDateTime(true) || bo.FilterBelegdatum == "01.01.0001".ToDateTime(true))
                        bo.FilterBelegdatum = null;
                }
                else
                    bo.FilterBelegdatum = null;
            }

            //
            // HistoriePositionenContainer
            //
            DataContainerSet dtoHistoriePositionenContainerContainer
                = dto.GetChild("HistoriePositionenContainer") as DataContainerSet;
            // Without a position child set the item's position list is left as it is; otherwise
            // each DTO position is converted to a new HistoriePosContainerItem and appended.
            if (dtoHistoriePositionenContainerContainer != null)
            {
                foreach (DataContainer dtoHistoriePositionenContainerItem in dtoHistoriePositionenContainerContainer)
                {
                    HistoriePosContainerItem boHistoriePositionenContainerItem
                        = new HistoriePosContainerItem();

                    FillBoHistoriePositionen(boHistoriePositionenContainerItem, dtoHistoriePositionenContainerItem);
                    bo.HistoriePositionenContainer.Add(boHistoriePositionenContainerItem);
                }
            }
        }

        /// <summary>
        /// Reads one position from its DTO; the key is derived at the end when the DTO carried
        /// none.
        /// </summary>
        private static void FillBoHistoriePositionen(HistoriePosContainerItem bo, DataContainer dto)
        {
            bo.KeyValue = dto.KeyValue;
            bo.UuidValue = dto.UuidValue;
            // Same guarded pattern as the header: fields absent from the DTO keep the new item's
            // values.
            if (dto.ContainsField("Mandant")) bo.Mandant = dto["Mandant"].ToInt16();
            if (dto.ContainsField(KeyField3)) bo.ConnID = dto[KeyField3].ToInt32();
            if (dto.ContainsField("ID")) bo.ID = dto["ID"].ToInt32();
            if (dto.ContainsField("BelID")) bo.BelID = dto["BelID"].ToInt32();
            if (dto.ContainsField(KeyField2)) bo.A0Empfaenger = dto[KeyField2].ToString(true);
            if (dto.ContainsField("A0Matchcode")) bo.A0Matchcode = dto["A0Matchcode"].ToString(true);
            if (dto.ContainsField("Belegkennzeichen")) bo.Belegkennzeichen = dto["Belegkennzeichen"].ToString(true);
            if (dto.ContainsField("Belegart")) bo.Belegart = dto["Belegart"].ToString(true);
            if (dto.ContainsField("Belegjahr")) bo.Belegjahr = dto["Belegjahr"].ToInt32();
            if (dto.ContainsField("Belegdatum")) bo.Belegdatum = dto["Belegdatum"].ToDateTime(true);
            if (dto.ContainsField("Belegnummer")) bo.Belegnummer = dto["Belegnummer"].ToInt32();
            if (dto.ContainsField("Referenznummer")) bo.Referenznummer = dto["Referenznummer"].ToString(true);
            if (dto.ContainsField("BelPosID")) bo.BelPosID = dto["BelPosID"].ToInt32();
            if (dto.ContainsField("Artikelnummer")) bo.Artikelnummer = dto["Artikelnummer"].ToString(true);
            if (dto.ContainsField("ArtikelMatchcode")) bo.ArtikelMatchcode = dto["ArtikelMatchcode"].ToString(true);
            if (dto.ContainsField("AuspraegungID")) bo.AuspraegungID = dto["AuspraegungID"].ToInt32();
            if (dto.ContainsField("VarianteText")) bo.VarianteText = dto["VarianteText"].ToString(true);
            if (dto.ContainsField("Chargenpflicht")) bo.Chargenpflicht = dto["Chargenpflicht"].ToInt16();
            if (dto.ContainsField("Nachweispflicht")) bo.Nachweispflicht = dto["Nachweispflicht"].ToInt16();
            if (dto.ContainsField("Einzelpreis")) bo.Einzelpreis = dto["Einzelpreis"].ToDecimal(true);
            if (dto.ContainsField("EinzelpreisNKS")) bo.EinzelpreisNKS = dto["EinzelpreisNKS"].ToInt16();
            if (dto.ContainsField("Erfassungsart")) bo.Erfassungsart = dto["Erfassungsart"].ToInt32();
            if (dto.ContainsField("Langtext")) bo.Langtext = dto["Langtext"].ToString(true);
            if (dto.ContainsField("Menge")) bo.Menge = dto["Menge"].ToDecimal(true);
            if (dto.ContainsField("MengeBasis")) bo.MengeBasis = dto["MengeBasis"].ToDecimal(true);
            if (dto.ContainsField("Mengeart")) bo.Mengeart = dto["Mengeart"].ToInt16();
            if (dto.ContainsField("MengeNKS")) bo.MengeNKS = dto["MengeNKS"].ToInt16();
            if (dto.ContainsField("Mengeneinheit")) bo.Mengeneinheit = dto["Mengeneinheit"].ToString(true);
            if (dto.ContainsField("MengeBasiseinheit")) bo.MengeBasiseinheit = dto["MengeBasiseinheit"].ToString(true);
            if (dto.ContainsField("UmrechnungsFaktorVK")) bo.UmrechnungsFaktorVK = dto["UmrechnungsFaktorVK"].ToDecimal(true);
            if (dto.ContainsField("UmrechnungsFaktorVPVK")) bo.UmrechnungsFaktorVPVK = dto["UmrechnungsFaktorVPVK"].ToDecimal(true);
            if (dto.ContainsField("WKZ")) bo.WKZ = dto["WKZ"].ToString(true);
            if (dto.ContainsField("MengeEingabe")) bo.MengeEingabe = dto["MengeEingabe"].ToDecimal(true);
            if (dto.ContainsField("MengeEingabeME")) bo.MengeEingabeME = dto["MengeEingabeME"].ToString(true);
            if (dto.ContainsField("MengeVP")) bo.MengeVP = dto["MengeVP"].ToDecimal(true);
            if (dto.ContainsField("MengeVPNKS")) bo.MengeVPNKS = dto["MengeVPNKS"].ToInt16();
            if (dto.ContainsField("MengeVPEinheit")) bo.MengeVPEinheit = dto["MengeVPEinheit"].ToString(true);
            if (dto.ContainsField("MengeVPEingabe")) bo.MengeVPEingabe = dto["MengeVPEingabe"].ToDecimal(true);
            if (dto.ContainsField("MengeVPEingabeME")) bo.MengeVPEingabeME = dto["MengeVPEingabeME"].ToString(true);
            if (dto.ContainsField("MengenartNewPos")) bo.MengenartNewPos = dto["MengenartNewPos"].ToInt16();

            // Runs after all fields are read so ConnID and ID are set: a position without a key
            // gets the Base64 encoding of ConnID and ID joined by two colons, e.g. ConnID 3 and ID
            // 17 encode the text 3::17.
            if (string.IsNullOrWhiteSpace(bo.KeyValue)) bo.KeyValue = StringExtensions.Base64Encode($"{bo.ConnID}::{bo.ID}");
        }

        #endregion

        //
        // Public
        //

        public override DataActionResult<DataContainer> Create(DataActionRequest<DataContainer> request)
        {
            // Creating is not handled here; a default result object comes back without touching
            // any data.
            return new DataActionResult<DataContainer>();
        }

        public override DataActionResult Delete(DataActionRequest request)
        {
            // Deleting likewise returns a default result and touches no data.
            return new DataActionResult();
        }

        /// <summary>
        /// Runs a named operation on the item sent in the request and returns the resulting item as
        /// a DTO.
        /// </summary>
        public override DataServiceExecuteResponse
            Execute(DataServiceExecuteRequest request)
        {
            // The request data is read into a new item first, so every branch, the default one
            // included, starts from the client's current header and positions.
            HistorieContainerItem bo = new HistorieContainerItem();
            // This manager only has the tenant; each named case replaces it with one built for the
            // item's connection and mode.
            BusinessLogic.HistorieManager Manager = new BusinessLogic.HistorieManager(Mandant);
            FillBo(bo, request.Data);
            switch (request.MethodName)
            {
                // Unknown method names skip all work, and the received item is filled straight
                // back into the response.
                default:
                    break;

                case "DataServiceExecuteGetItem":
                    {
                        Manager = new BusinessLogic.HistorieManager(Mandant, bo.ConnID, (HistorieModus)bo.HistorieModus);
                        Manager.Load();
                        // Only the two older-documents modes set a target document type, taking
                        // the Kennzeichen of the first VK or EK entry the manager loaded,
                        // respectively.
                        if (bo.HistorieModus == (int)HistorieModus.Aeltere)
                            bo.ZielBelegartVK = Manager.ZielBelegartenVK.FirstOrDefault().Kennzeichen;
                        else if (bo.HistorieModus == (int)HistorieModus.AeltereEK)
                            bo.ZielBelegartEK = Manager.ZielBelegartenEK.FirstOrDefault().Kennzeichen;

                        // The connection number is taken from the manager after loading, and the
                        // delivery date is reset to today on every load.
                        bo.ConnID = Manager.ConnId;
                        bo.Liefertermin = DateTime.Today;
                        // Merge returns the item used from here on; Anzahl is then the size of its
                        // position list.
                        bo = HistorieContainerHelper.Merge(Mandant, Manager.HistoriePositionen, bo);
                        bo.Anzahl = bo.HistoriePositionenContainer.Count();
                        break;
                    }
                case "DataServiceExecuteGetItemFilterSortierung":
                    {
                        Manager = new BusinessLogic.HistorieManager(Mandant, bo.ConnID, (HistorieModus)bo.HistorieModus);
                        // The filter arguments are the values FillBoHistorie read, where blank or
                        // sentinel filter dates have already become null.
                        Manager.Load(bo.FilterArtikelnummer, bo.FilterArtikelMatchcode, bo.FilterBelegdatum, bo.Sortierung);
                        if (bo.HistorieModus == (int)HistorieModus.Aeltere)
                            bo.ZielBelegartVK = Manager.ZielBelegartenVK.FirstOrDefault().Kennzeichen;
                        else if (bo.HistorieModus == (int)HistorieModus.AeltereEK)
                            bo.ZielBelegartEK = Manager.ZielBelegartenEK.FirstOrDefault().Kennzeichen;

                        bo.ConnID = Manager.ConnId;
                        bo.Liefertermin = DateTime.Today;
                        // Unlike the plain load, positions sent by the client are cleared first,
                        // so after Merge the list holds only what the filtered, sorted load
                        // produced.
                        if (bo.HistoriePositionenContainer.Count() > 0)
                            bo.HistoriePositionenContainer.Clear();
                        bo = HistorieContainerHelper.Merge(Mandant, Manager.HistoriePositionen, bo);
                        bo.Anzahl = bo.HistoriePositionenContainer.Count();
                        break;
                    }
                case "DataServiceExecuteSave":
                    {
                        Manager = new BusinessLogic.HistorieManager(Mandant, bo.ConnID, (HistorieModus)bo.HistorieModus);
                        Manager.Load();
                        // Nothing is written unless at least one position has a positive
                        // MengeEingabe or MengeVPEingabe; otherwise the item returns as received.
                        // When it is written, the item is marked dirty and counted, merged into
                        // the manager's loaded positions, and the manager then updates them.
                        if (bo.HistoriePositionenContainer.Any(p => p.MengeEingabe > 0 || p.MengeVPEingabe > 0))
                        {
                            bo.IstDirty = true;
                            bo.Anzahl = bo.HistoriePositionenContainer.Count();
                            HistorieContainerHelper.Merge(bo, Manager.HistoriePositionen);
                            Manager.Update();
                        }
                        break;
                    }
                case "DataServiceExecutePositionUpdate":
                    {
                        Manager = new BusinessLogic.HistorieManager(Mandant, bo.ConnID, (HistorieModus)bo.HistorieModus);
                        Manager.Load();
                        // Same rule and steps as DataServiceExecuteSave: only a positive
                        // MengeEingabe or MengeVPEingabe on some position leads to a merge and
                        // Manager.Update.
                        if (bo.HistoriePositionenContainer.Any(p => p.MengeEingabe > 0 || p.MengeVPEingabe > 0))
                        {
                            bo.IstDirty = true;
                            bo.Anzahl = bo.HistoriePositionenContainer.Count();
                            HistorieContainerHelper.Merge(bo, Manager.HistoriePositionen);
                            Manager.Update();
                        }
                        break;
                    }
            }
            // Every path ends here, so the response carries the item in DTO form, with any missing
            // UUIDs generated by FillDtoHistorie.
            DataContainer dto = new DataContainer();
            FillDto(dto, bo);

            return DataServiceExecuteResponse.SuccessResponse(dto);
        }

        /// <summary>
        /// Loads one Historie record from its composite key through Manager.Prepare and returns it
        /// as a DTO.
        /// </summary>
        public override DataActionResult<DataContainer> GetItem(DataActionRequest request)
        {
            // The request key is decoded into three parts read by position in KeyField order: the
            // mode, a string handed to Prepare, and the connection number for the manager.
            var keys = DecodeKeys(request.Key);
            var dto = new DataContainer();
            var bo = new HistorieContainerItem();
            try
            {
                var modus = (HistorieModus)(ConversionHelper.ToInt16(keys[0]));
                var connID = ConversionHelper.ToString(keys[1]);
                var connId = ConversionHelper.ToInt32(keys[2]);

                BusinessLogic.HistorieManager Manager = new BusinessLogic.HistorieManager(Mandant, connId, modus);
                Manager.Prepare(connID);

                // The merge starts from an empty item, so the result holds the prepared positions
                // plus whatever Merge sets on the header.
                bo = HistorieContainerHelper.Merge(Mandant, Manager.HistoriePositionen, bo);
                FillDto(dto, bo);

                return DataActionResult.Succeeded(dto);
            }
            catch (DataNotFoundException ex)
            {
                // A missing record is logged and reported as not found; any other exception is
                // logged and returned as a server error.
                TraceLog.LogException(ex);
                return DataActionResult.NotFound<DataContainer>();
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                return DataActionResult.ServerError<DataContainer>(ex);
            }
        }

        public override DataActionResult<DataContainerSet> GetList(DataActionRequest request)
        {
            // Lists are not served here; a default result comes back.
            return new DataActionResult<DataContainerSet>();
        }

        /// <summary>
        /// Builds a new-record template from a tenant-only manager prepared without arguments.
        /// </summary>
        public override DataActionResult<DataContainer> GetTemplate(DataActionRequest request)
        {
            var dto = new DataContainer();
            HistorieContainerItem bo = new HistorieContainerItem();

            BusinessLogic.HistorieManager Manager = new BusinessLogic.HistorieManager(Mandant);
            Manager.Prepare();

            bo = HistorieContainerHelper.Merge(Mandant, Manager.HistoriePositionen, bo);
            FillDto(dto, bo);

            // Key and version are cleared after FillDto, so the template has neither, while the
            // UUIDs generated during the fill remain.
            dto.KeyValue = string.Empty;
            dto.VersionStamp = string.Empty;

            return DataActionResult.Succeeded(dto);
        }

        /// <summary>
        /// Registers the three key field names as primary keys on the metadata structure.
        /// </summary>
        public override void
            PrepareMetadata(DataObjectBase rawMetadata)
        {
            // Metadata of any other type is left unchanged.
            DataStructure metadata = rawMetadata as DataStructure;
            if (metadata != null)
            {
                //
                // PrimaryKeys
                //
                if (!string.IsNullOrEmpty(KeyField1))
                {
                    // A key field is only registered when the metadata has a field of that name;
                    // otherwise the matching primary key slot is not assigned.
                    DataFieldObjectBase field = metadata.Fields.TryGetItem(KeyField1);
                    if (field != null)
                    {
                        metadata.PrimaryKeyField1 = KeyField1;
                    }
                }

                if (!string.IsNullOrEmpty(KeyField2))
                {
                    DataFieldObjectBase field = metadata.Fields.TryGetItem(KeyField2);
                    if (field != null)
                    {
                        metadata.PrimaryKeyField2 = KeyField2;
                    }
                }

                if (!string.IsNullOrEmpty(KeyField3))
                {
                    DataFieldObjectBase field = metadata.Fields.TryGetItem(KeyField3);
                    if (field != null)
                    {
                        metadata.PrimaryKeyField3 = KeyField3;
                    }
                }
            }
        }
    }
}
