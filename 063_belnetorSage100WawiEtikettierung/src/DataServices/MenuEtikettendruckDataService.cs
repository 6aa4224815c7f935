/*
 * Serves the label-printing menu form through the data service interface. Each request's
 * DataContainer is copied into a MenuEtikettendruckItem by FillBo, handed to a
 * MenuEtikettendruckManager built for the current Mandant, and the resulting item is copied back
 * into a new DataContainer by FillDto. Execute picks the manager operation from the request's
 * method name, GetItem loads one item from a three-part key, and GetTemplate returns a blank
 * starting item for the current user. Besides its scalar fields, the header container carries six
 * child sets: batches, serial numbers, free-input batches, free-input serial numbers, article
 * variants and configuration rows. Each child set is mapped by its own pair of fill helpers.
 */
using System;
using Renlarex.Core;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.Shared.Data;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using Renlarex.OfficeLine.Engine.Runtime;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Data.Entities.Main.Wawi;
using Renlarex.OfficeLine.Data.Entities.QueryModel;
using Renlarex.OfficeLine.Data.Tools;
using RealTime = belnetor.Sage100.Wawi.Etikettierung.RealTimeData;
using belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataContainers;
using Renlarex.OfficeLine.Data.Entities.Main.WawiBase;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.DataServices
{
    /// <summary>
    /// The class has no mutable fields of its own. Each public method creates its own item and
    /// manager, so nothing carries over from one request to the next.
    /// </summary>
    public class MenuEtikettendruckDataService : DataServiceBase
    {
        /// <summary>
        /// PrepareMetadata promotes these three names to primary key slots 1 to 3. The fill helpers
        /// also use them as the container field names for the article range start, the range end
        /// and the variant id.
        /// </summary>
        private const string KeyField1 = "ArtikelnummerVon";
        private const string KeyField2 = "ArtikelnummerBis";
        private const string KeyField3 = "AuspraegungId";
        private const string UuidTag = "$uuid";
        private const string IsDirtyTag = "IsDirty";
        private const string IsSelectedTag = "IsSelected";
        private const string IsDeletedTag = "IsDeleted";
        private const string IsTemporarySavedTag = "IsTemporarySaved";

        #region DataService Interface
        /// <summary>
        /// Runs one form action. The container is first turned into an item, the named manager
        /// operation runs on it, and the item is then serialised back. The reply therefore always
        /// has the full header and child-set layout, whichever method ran.
        /// </summary>
        public override DataServiceExecuteResponse Execute(DataServiceExecuteRequest request)
        {
            MenuEtikettendruckItem bo = new MenuEtikettendruckItem();

            MenuEtikettendruckManager executeManager = new MenuEtikettendruckManager(this.Mandant);

            // The item must be filled before the switch, because every manager operation works
            // from the values and child rows the client sent.
            FillBo(bo, request.Data);

            // Method names are matched exactly and are case-sensitive, so a name spelled
            // differently from these strings falls through to the default branch.
            switch (request.MethodName)
            {
                case "MenuEtikettendruckExeutePrintPrepare":
                    // The call's result, if any, is not assigned. The reply is built from bo as it
                    // stands after the call.
                    executeManager.ExecutePreparePrint(bo);
                    break;
                case "MenuEtikettendruckRefreshForm":
                    // This replaces bo with the returned item. From here on the reply reflects
                    // only what the manager returned, not the incoming data.
                    bo = executeManager.ExecuteRefreshItem(bo);
                    break;
                case "MenuEtikettendruckRecalcForm":
                    // Order matters here: the configuration lookup receives the item that the
                    // recalculation returned. Swapping the two calls would read configuration for
                    // the unrecalculated values.
                    bo = executeManager.ExecuteRecalcItem(bo);
                    bo = executeManager.GetItemEtikettendruckConfig(bo);
                    break;
                case "MenuEtikettendruckGroupConfigItems":
                    // As with the print preparation, any return value is dropped and the reply is
                    // built from bo after the call.
                    executeManager.GetItemConfigGrouped(bo);
                    break;
                // An unknown method name is not an error. The incoming data is echoed back after a
                // FillBo/FillDto round trip, and it gains a UUID if it had none.
                default:
                    break;
            }

            DataContainer dto = new DataContainer();
            // FillDto also writes generated UUIDs back into bo and its child items, wherever those
            // were empty.
            FillDto(dto, bo);

            // There is no try/catch here, unlike GetItem. An exception from a manager call or a
            // fill helper leaves this method instead of becoming a failure response.
            return DataServiceExecuteResponse.SuccessResponse(dto);
        }

        /// <summary>
        /// Loads one item from the encoded key. A missing record maps to NotFound, and any other
        /// exception maps to a server error; both are logged first.
        /// </summary>
        public override DataActionResult<DataContainer> GetItem(DataActionRequest request)
        {
            // The decoded key parts are read by position: part 0 is the article number, part 1 the
            // batch and part 2 the variant id.
            var keys = DataServiceBase.DecodeKeys(request.Key);
            DataContainer dto = new DataContainer();
            MenuEtikettendruckItem bo = new MenuEtikettendruckItem();
            MenuEtikettendruckManager manager = new MenuEtikettendruckManager(this.Mandant);

            try
            {
                // Any exception here, such as a key that decodes to fewer than three parts, is
                // raised inside the try and so ends as a server error.
                string artikelnummer = ConversionHelper.ToString(keys[0]);
                string charge = ConversionHelper.ToString(keys[1]);
                // This is the variant id, converted to a 32-bit integer before it is handed to the
                // manager together with the article number and the user name.
                int auspraegungId = ConversionHelper.ToInt32(keys[2]);

                //Entität aus Datenbank anhand der ID laden und in die Attribute der Entität mappen
                bo = manager.GetItem(artikelnummer, auspraegungId, this.Mandant.Benutzer.Name);

                // The DTO is only filled after a successful load, so error responses carry no
                // container.
                FillDto(dto, bo);

                return DataActionResult.Succeeded<DataContainer>(dto);
            }
            catch (DataNotFoundException DNFex)
            {
                // This catch must stay ahead of the general Exception catch. Otherwise not-found
                // cases would be reported as server errors.
                TraceLog.LogException(DNFex);
                return DataActionResult.NotFound<DataContainer>();
            }
            catch (Exception ex)
            {
                // The exception object is passed into the result, so its details reach the
                // response, not just the trace log.
                TraceLog.LogException(ex);
                return DataActionResult.ServerError<DataContainer>(ex);
            }
        }

        /// <summary>
        /// Returns a newly constructed result without loading or filling any list.
        /// </summary>
        public override DataActionResult<DataContainerSet> GetList(DataActionRequest request)
        {
            return new DataActionResult<DataContainerSet>();
        }

        /// <summary>
        /// Builds the starting item for a new form for the current user, as supplied by the
        /// manager.
        /// </summary>
        public override DataActionResult<DataContainer> GetTemplate(DataActionRequest request)
        {
            DataContainer dto = new DataContainer();
            MenuEtikettendruckItem bo = new MenuEtikettendruckItem();
            MenuEtikettendruckManager manager = new MenuEtikettendruckManager(this.Mandant);

            bo = manager.GetTemplate(this.Mandant.Benutzer.Name);

            FillDto(dto, bo);

            // Clearing the key and version stamp after FillDto makes the client treat the template
            // as a new, unsaved record. FillDto would otherwise copy whatever key and stamp the
            // manager set. The UUID is kept, and FillDto generates it if it was empty.
            dto.KeyValue = string.Empty;
            dto.VersionStamp = string.Empty;

            return DataActionResult.Succeeded<DataContainer>(dto);
        }

        /// <summary>
        /// Tells the framework which fields make up the primary key of this structure. Anything
        /// other than a DataStructure is left untouched.
        /// </summary>
        public override void PrepareMetadata(DataObjectBase rawMetadata)
        {
            // Prepare Metadata
            DataStructure rawStructure = rawMetadata as DataStructure;
            if (rawStructure != null)
            {
                // Each slot is set only when the structure actually has a field of that name. A
                // structure missing, say, ArtikelnummerBis keeps whatever PrimaryKeyField2 it
                // already had, while slots 1 and 3 are still set.
                if (!string.IsNullOrEmpty(MenuEtikettendruckDataService.KeyField1))
                {
                    DataFieldObjectBase keyField = rawStructure.Fields.TryGetItem(MenuEtikettendruckDataService.KeyField1);
                    if (keyField != null)
                    {
                        rawStructure.PrimaryKeyField1 = MenuEtikettendruckDataService.KeyField1;
                    }
                }
                if (!string.IsNullOrEmpty(MenuEtikettendruckDataService.KeyField2))
                {
                    DataFieldObjectBase keyField = rawStructure.Fields.TryGetItem(MenuEtikettendruckDataService.KeyField2);
                    if (keyField != null)
                    {
                        rawStructure.PrimaryKeyField2 = MenuEtikettendruckDataService.KeyField2;
                    }
                }
                if (!string.IsNullOrEmpty(MenuEtikettendruckDataService.KeyField3))
                {
                    DataFieldObjectBase keyField = rawStructure.Fields.TryGetItem(MenuEtikettendruckDataService.KeyField3);
                    if (keyField != null)
                    {
                        rawStructure.PrimaryKeyField3 = MenuEtikettendruckDataService.KeyField3;
                    }
                }
            }
        }
        #endregion DataService Interface
        #region Fills

        /// <summary>
        /// Entry point for item-to-container mapping used by Execute, GetItem and GetTemplate; it
        /// only forwards to the header mapper.
        /// </summary>
        private static void FillDto(DataContainer dto, MenuEtikettendruckItem bo)
        {
            MenuEtikettendruckDataService.FillDtoEtikettendruck(dto, bo);
        }

        /// <summary>
        /// Entry point for container-to-item mapping used by Execute; it only forwards to the
        /// header mapper.
        /// </summary>
        private static void FillBo(MenuEtikettendruckItem bo, DataContainer dto)
        {
            MenuEtikettendruckDataService.FillBoEtikettendruck(bo, dto);
        }

        /// <summary>
        /// Writes the header values and then rebuilds all six child sets from the item's
        /// collections. Each child set is attached even when its source collection is null, so the
        /// client always receives all six, possibly empty.
        /// </summary>
        private static void FillDtoEtikettendruck(DataContainer dto, MenuEtikettendruckItem bo)
        {
            dto.KeyValue = bo.KeyValue;
            // A missing UUID is generated and stored back on bo, so later serialisations of the
            // same item reuse the same identifier instead of making a new one.
            if (String.IsNullOrEmpty(bo.UuidValue))
            {
                bo.UuidValue = Guid.NewGuid().ToString();
            }
            dto.UuidValue = bo.UuidValue;
            dto.VersionStamp = bo.VersionStamp;

            // Mandant is written here as int?, while FillBoEtikettendruck reads it back with
            // ToInt16.
            dto.Fill<int?>("Mandant", bo.Mandant);
            dto.Fill<string>("UserName", bo.UserName);

            dto.Fill<string>("Kunde", bo.Kunde);
            dto.Fill<string>("KundeVkPreis", bo.KundeVkPreis);
            dto.Fill<bool?>("UebernahmeInAdresse", bo.UebernahmeInAdresse);

            //Felder = Felder, die benötigt werden, um Artikeldaten zu laden
            dto.Fill<int?>(KeyField3, bo.AuspraegungId);
            // The range start is written twice, once under the key field name and once under a
            // display field. The range end below follows the same pattern.
            dto.Fill<string>(KeyField1, bo.ArtikelnummerVon);
            dto.Fill<string>("ArtikelnummerVonShow", bo.ArtikelnummerVon);
            dto.Fill<int?>("AuspraegungIdVon", bo.AuspraegungIdVon);
            dto.Fill<string>("AuspraegungIdVonShow", bo.AuspraegungIdVonShow);
            dto.Fill<string>(KeyField2, bo.ArtikelnummerBis);
            dto.Fill<string>("ArtikelnummerBisShow", bo.ArtikelnummerBis);
            dto.Fill<int?>("AuspraegungIdBis", bo.AuspraegungIdBis);
            dto.Fill<string>("AuspraegungIdBisShow", bo.AuspraegungIdBisShow);
            dto.Fill<string>("ArtikelgruppeVon", bo.ArtikelgruppeVon);
            dto.Fill<string>("ArtikelgruppeBis", bo.ArtikelgruppeBis);
            dto.Fill<string>("Artikelgruppen", bo.Artikelgruppen);
            dto.Fill<string>("ProduktionVariante", bo.ProduktionVariante);
            dto.Fill<bool?>("NurGrundartikel", bo.NurGrundartikel);
            dto.Fill<bool?>("NurStandardEAN", bo.NurStandardEAN);

            dto.Fill<bool?>("ChargeSerienNrDrucken", bo.ChargeSerienNrDrucken);
            dto.Fill<bool?>("FreieChargeSerienNrEingabe", bo.FreieChargeSerienNrEingabe);
            dto.Fill<string>("Sortierung", bo.Sortierung);
            dto.Fill<bool?>("DruckSofort", bo.DruckSofort);
            dto.Fill<bool?>("Vorschau", bo.Vorschau);
            dto.Fill<int?>("Anzahl", bo.Anzahl);
            dto.Fill<string>("Bericht", bo.Bericht);
            dto.Fill<string>("Drucker", bo.Drucker);
            dto.Fill<bool?>("UebernahmeReportPrinterDef", bo.UebernahmeReportPrinterDef);
            dto.Fill<int?>("ConnId", bo.ConnId);
            dto.Fill<int?>("DruckjobId", bo.DruckjobId);
            dto.Fill<decimal?>("MengeGesamt", bo.MengeGesamt);
            dto.Fill<decimal?>("MengeAuswahl", bo.MengeAuswahl);
            dto.Fill<decimal?>("MengeDifferenz", bo.MengeDifferenz);
            dto.Fill<decimal?>("MengeAufEtikett", bo.MengeAufEtikett);

            dto.Fill<string>("ReferenznummerAufEtikett", bo.ReferenznummerAufEtikett);
            dto.Fill<string>("ReferenzzeichenAufEtikett", bo.ReferenzzeichenAufEtikett);

            // DataContainerSet Artikelchargenliste
            DataContainerSet dsetChargen = new DataContainerSet();
            // A null collection yields an empty set rather than a missing child.
            if (bo.ArtikelChargenItems != null)
            {
                foreach (MenuEtikettendruckChargenSerienNrItem item in bo.ArtikelChargenItems)
                {
                    DataContainer dtoItem = new DataContainer();
                    // Batch rows go through the batch mapper, which only fills the container when
                    // the row's mode equals ChargeSerienNrModes.Charge.
                    FillDtoMenuEtikettendruckChargen(dtoItem, item);
                    dsetChargen.Add(dtoItem);
                }
            }
            // The child name must match the one FillBoEtikettendruck reads, or the rows will not
            // come back on the next request.
            dto.SetChild<DataContainerSet>(dsetChargen, "EtikettendruckChargen");

            // DataContainerSet Artikelseriennummernliste
            DataContainerSet dsetSeriennummern = new DataContainerSet();
            if (bo.ArtikelSeriennummernItems != null)
            {
                foreach (MenuEtikettendruckChargenSerienNrItem item in bo.ArtikelSeriennummernItems)
                {
                    DataContainer dtoItem = new DataContainer();
                    FillDtoMenuEtikettendruckSeriennummern(dtoItem, item);
                    dsetSeriennummern.Add(dtoItem);
                }
            }
            dto.SetChild<DataContainerSet>(dsetSeriennummern, "EtikettendruckSeriennummern");

            // DataContainerSet Chargenlist für Freeinput.. Kein bestehender Chargen Datensatz, nur eingegebene Chargen
            DataContainerSet dsetChargenFreeInput = new DataContainerSet();
            if (bo.ArtikelChargenItemsFreeInput != null)
            {
                foreach (MenuEtikettendruckChargenSerienNrItem item in bo.ArtikelChargenItemsFreeInput)
                {
                    // Free-input rows with a null, empty or whitespace-only batch are dropped. For
                    // example, of the entries "L1", "" and "  ", only "L1" is sent.
                    if (String.IsNullOrWhiteSpace(item.Charge))
                    {
                        continue;
                    }
                    DataContainer dtoItem = new DataContainer();
                    FillDtoMenuEtikettendruckChargen(dtoItem, item);
                    dsetChargenFreeInput.Add(dtoItem);
                }
            }
            dto.SetChild<DataContainerSet>(dsetChargenFreeInput, "EtikettendruckChargenFreeInput");

            // DataContainerSet Seriennummernliste für Freeinput.. Keine bestehenden Seriennummern Datensätze, nur eingegebene
            DataContainerSet dsetSeriennummernFreeInput = new DataContainerSet();
            if (bo.ArtikelSeriennummernItemsFreeInput != null)
            {
                foreach (MenuEtikettendruckChargenSerienNrItem item in bo.ArtikelSeriennummernItemsFreeInput)
                {
                    // The same filtering applies to free-input serial numbers: blank entries are
                    // left out of the set.
                    if (String.IsNullOrWhiteSpace(item.Seriennummer))
                    {
                        continue;
                    }
                    DataContainer dtoItem = new DataContainer();
                    FillDtoMenuEtikettendruckSeriennummern(dtoItem, item);
                    dsetSeriennummernFreeInput.Add(dtoItem);
                }
            }
            dto.SetChild<DataContainerSet>(dsetSeriennummernFreeInput, "EtikettendruckSeriennummernFreeInput");

            // DataContainerSet Artikelvarianten..
            DataContainerSet dsetArtikelvarianten = new DataContainerSet();
            if (bo.ArtikelVariantenItems != null)
            {
                foreach (MenuEtikettendruckVariantenItem item in bo.ArtikelVariantenItems)
                {
                    DataContainer dtoItem = new DataContainer();
                    FillDtoMenuEtikettendruckVarianten(dtoItem, item);
                    dsetArtikelvarianten.Add(dtoItem);
                }
            }
            dto.SetChild<DataContainerSet>(dsetArtikelvarianten, "EtikettendruckVarianten");

            // DataContainerSet Artikelconfignach Grupe..
            DataContainerSet dsetArtikelconfig = new DataContainerSet();
            // Configuration rows are written in the order the item holds them; no sorting or
            // grouping happens here.
            if (bo.ConfigItems != null)
            {
                foreach (MenuEtikettendruckConfigItem item in bo.ConfigItems)
                {
                    DataContainer dtoItem = new DataContainer();
                    FillDtoMenuEtikettendruckConfig(dtoItem, item);
                    dsetArtikelconfig.Add(dtoItem);
                }
            }
            dto.SetChild<DataContainerSet>(dsetArtikelconfig, "EtikettendruckConfig");
        }

        /// <summary>
        /// Maps one batch row. The early return on the mode check means a row of any other mode
        /// leaves its container untouched.
        /// </summary>
        private static void FillDtoMenuEtikettendruckChargen(DataContainer dto, MenuEtikettendruckChargenSerienNrItem bo)
        {
           if (bo.ChargeSerienNrModus != (short)ChargeSerienNrModes.Charge)
            {
                return;
            }
            // Key, UUID and stamp are only copied once the mode check has passed.
            dto.KeyValue = bo.KeyValue;
            if (String.IsNullOrEmpty(bo.UuidValue))
            {
                bo.UuidValue = Guid.NewGuid().ToString();
            }
            dto.UuidValue = bo.UuidValue;
            dto.VersionStamp = bo.VersionStamp;
            
            // Only batch rows get this state. Serial number, variant and configuration containers
            // keep whatever state a new DataContainer starts with.
            dto.State = DataContainerState.Added; // to write POST primary key
            dto.Fill<short?>("Mandant", bo.Mandant);
            dto.Fill<string>("Artikelnummer", bo.Artikelnummer);
            dto.Fill<string>("Charge", bo.Charge);
            dto.Fill<DateTime?>("Verfallsdatum", bo.Verfallsdatum);
            dto.Fill<int?>("Menge", bo.Menge);
            dto.Fill<int?>("Bestand", bo.Bestand);
            dto.Fill<short?>("ChargeSerienNrModus", bo.ChargeSerienNrModus);
        }

        /// <summary>
        /// Maps one serial number row. Any mode other than ChargeSerienNrModes.Seriennr returns
        /// before any field is written.
        /// </summary>
        private static void FillDtoMenuEtikettendruckSeriennummern(DataContainer dto, MenuEtikettendruckChargenSerienNrItem bo)
        {
            if (bo.ChargeSerienNrModus != (short)ChargeSerienNrModes.Seriennr)
            {
                return;
            }
            dto.KeyValue = bo.KeyValue;
            if (String.IsNullOrEmpty(bo.UuidValue))
            {
                bo.UuidValue = Guid.NewGuid().ToString();
            }
            dto.UuidValue = bo.UuidValue;
            dto.VersionStamp = bo.VersionStamp;
            
            // Unlike batch rows, serial rows carry the selection flag and no expiry date, quantity
            // or stock.
            dto.Fill<short?>("Mandant", bo.Mandant);
            dto.Fill<string>("Artikelnummer", bo.Artikelnummer);
            dto.Fill<string>("Seriennummer", bo.Seriennummer);
            dto.Fill<bool?>("Ausgewaehlt", bo.Ausgewaehlt);
            dto.Fill<short?>("ChargeSerienNrModus", bo.ChargeSerienNrModus);
        }

        /// <summary>
        /// Maps one variant row. There is no mode check, so every variant item is written out in
        /// full.
        /// </summary>
        private static void FillDtoMenuEtikettendruckVarianten(DataContainer dto, MenuEtikettendruckVariantenItem bo)
        {
            dto.KeyValue = bo.KeyValue;
            if (String.IsNullOrEmpty(bo.UuidValue))
            {
                bo.UuidValue = Guid.NewGuid().ToString();
            }
            dto.UuidValue = bo.UuidValue;
            dto.VersionStamp = bo.VersionStamp;

            dto.Fill<short?>("Mandant", bo.Mandant);
            dto.Fill<string>("Artikelnummer", bo.Artikelnummer);
            // The variant id uses the shared KeyField3 name, the same field name the header uses
            // for its own variant id.
            dto.Fill<int?>(KeyField3, bo.AuspraegungId);
            dto.Fill<string>("Matchcode", bo.Matchcode);
            dto.Fill<string>("Bezeichnung1", bo.Bezeichnung1);
            dto.Fill<string>("Bezeichnung2", bo.Bezeichnung2);
            dto.Fill<string>("AuspraegungText", bo.AuspraegungText);
            dto.Fill<string>("Auspraegung1Text", bo.Auspraegung1Text);
            dto.Fill<string>("Auspraegung2Text", bo.Auspraegung2Text);
            dto.Fill<int?>("Sortierung1", bo.Sortierung1);
            dto.Fill<int?>("Sortierung2", bo.Sortierung2);
            dto.Fill<int?>("Menge", bo.Menge);
        }

        /// <summary>
        /// Maps one configuration row, including its report, printer, count and factor.
        /// </summary>
        private static void FillDtoMenuEtikettendruckConfig(DataContainer dto, MenuEtikettendruckConfigItem bo)
        {
            dto.KeyValue = bo.KeyValue;
            if (String.IsNullOrEmpty(bo.UuidValue))
            {
                bo.UuidValue = Guid.NewGuid().ToString();
            }
            dto.UuidValue = bo.UuidValue;
            dto.VersionStamp = bo.VersionStamp;

            dto.Fill<short?>("Mandant", bo.Mandant);
            // Connection, job and sub-job ids are marked as key fields. The job id also appears on
            // the header, where it is written as int? in the same way.
            dto.Fill<int?>("ConnId", bo.ConnId);     //KeyField 
            dto.Fill<int?>("DruckjobId", bo.DruckjobId);//KeyField
            dto.Fill<int?>("DruckjobSubId", bo.DruckjobSubId);//KeyField
            dto.Fill<string>("Artikelnummer", bo.Artikelnummer);
            dto.Fill<int?>(KeyField3, bo.AuspraegungId);
            dto.Fill<string>("Matchcode", bo.Matchcode);
            dto.Fill<string>("AuspraegungText", bo.AuspraegungText);
            dto.Fill<string>("Kto", bo.Kto);
            dto.Fill<string>("KtoMatchcode", bo.KtoMatchcode);
            dto.Fill<decimal?>("Faktor", bo.Faktor);
            dto.Fill<int?>("Anzahl", bo.Anzahl);
            dto.Fill<int?>("Standardanzahl", bo.Standardanzahl);
            dto.Fill<string>("Bericht", bo.Bericht);
            dto.Fill<string>("Drucker", bo.Drucker);
            dto.Fill<int?>("Id", bo.Id);
            dto.Fill<string>("ChargeSeriennummer", bo.ChargeSeriennummer);
            dto.Fill<DateTime?>("Verfallsdatum", bo.Verfallsdatum);
        }

        /// <summary>
        /// Rebuilds the item from the header container and its child sets. Header key, UUID and
        /// stamp are copied unconditionally, so a container without them clears those values on the
        /// item.
        /// </summary>
        private static void FillBoEtikettendruck(MenuEtikettendruckItem bo, DataContainer dto)
        {
            bo.KeyValue = dto.KeyValue;
            bo.UuidValue = dto.UuidValue;
            bo.VersionStamp = dto.VersionStamp;

            //Header
            if (dto.ContainsField("Mandant")) bo.Mandant = Conversion.ToInt16(dto["Mandant"]);
            // Every scalar after this point is guarded by ContainsField. A field the client did
            // not send leaves the item's existing value in place instead of resetting it.
            if (dto.ContainsField("UserName")) bo.UserName = Conversion.ToString(dto["UserName"], true);

            if (dto.ContainsField("Kunde")) bo.Kunde = Conversion.ToString(dto["Kunde"], true);
            if (dto.ContainsField("KundeVkPreis")) bo.KundeVkPreis = Conversion.ToString(dto["KundeVkPreis"], true);
            if (dto.ContainsField("UebernahmeInAdresse")) bo.UebernahmeInAdresse = Conversion.ToBoolean(dto["UebernahmeInAdresse"]);

            // The range start and end come from the primary key field names, not from the display
            // fields written alongside them.
            if (dto.ContainsField(KeyField1)) bo.ArtikelnummerVon = Conversion.ToString(dto[KeyField1], true);
            if (dto.ContainsField(KeyField2)) bo.ArtikelnummerBis = Conversion.ToString(dto[KeyField2], true);
            if (dto.ContainsField(KeyField3)) bo.AuspraegungId = Conversion.ToInt32(dto[KeyField3]);
            if (dto.ContainsField("AuspraegungIdVon")) bo.AuspraegungIdVon = Conversion.ToInt32(dto["AuspraegungIdVon"]);
            if (dto.ContainsField("AuspraegungIdBis")) bo.AuspraegungIdBis = Conversion.ToInt32(dto["AuspraegungIdBis"]);
            if (dto.ContainsField("ArtikelgruppeVon")) bo.ArtikelgruppeVon = Conversion.ToString(dto["ArtikelgruppeVon"], true);
            if (dto.ContainsField("ArtikelgruppeBis")) bo.ArtikelgruppeBis = Conversion.ToString(dto["ArtikelgruppeBis"], true);
            if (dto.ContainsField("Artikelgruppen")) bo.Artikelgruppen = Conversion.ToString(dto["Artikelgruppen"], true);
            if (dto.ContainsField("ProduktionVariante")) bo.ProduktionVariante = Conversion.ToString(dto["ProduktionVariante"], true);
            if (dto.ContainsField("NurGrundartikel")) bo.NurGrundartikel = Conversion.ToBoolean(dto["NurGrundartikel"]);
            if (dto.ContainsField("NurStandardEAN")) bo.NurStandardEAN = Conversion.ToBoolean(dto["NurStandardEAN"]);

            if (dto.ContainsField("ChargeSerienNrDrucken")) bo.ChargeSerienNrDrucken = Conversion.ToBoolean(dto["ChargeSerienNrDrucken"]);
            if (dto.ContainsField("FreieChargeSerienNrEingabe")) bo.FreieChargeSerienNrEingabe = Conversion.ToBoolean(dto["FreieChargeSerienNrEingabe"]);
            if (dto.ContainsField("Sortierung")) bo.Sortierung = Conversion.ToString(dto["Sortierung"], true);
            if (dto.ContainsField("DruckSofort")) bo.DruckSofort = Conversion.ToBoolean(dto["DruckSofort"]);
            if (dto.ContainsField("Vorschau")) bo.Vorschau = Conversion.ToBoolean(dto["Vorschau"]);
            if (dto.ContainsField("Anzahl")) bo.Anzahl = Conversion.ToInt32(dto["Anzahl"]);
            if (dto.ContainsField("Bericht")) bo.Bericht = Conversion.ToString(dto["Bericht"], true);
            if (dto.ContainsField("Drucker")) bo.Drucker = Conversion.ToString(dto["Drucker"], true);
            if (dto.ContainsField("UebernahmeReportPrinterDef")) bo.UebernahmeReportPrinterDef = Conversion.ToBoolean(dto["UebernahmeReportPrinterDef"]);
            if (dto.ContainsField("ConnId")) bo.ConnId = Conversion.ToInt32(dto["ConnId"]);
            if (dto.ContainsField("DruckjobId")) bo.DruckjobId = Conversion.ToInt32(dto["DruckjobId"]);
            if (dto.ContainsField("MengeGesamt")) bo.MengeGesamt = Conversion.ToDecimal(dto["MengeGesamt"], true);
            if (dto.ContainsField("MengeAuswahl")) bo.MengeAuswahl = Conversion.ToDecimal(dto["MengeAuswahl"], true);
            if (dto.ContainsField("MengeDifferenz")) bo.MengeDifferenz = Conversion.ToDecimal(dto["MengeDifferenz"], true);
            if (dto.ContainsField("MengeAufEtikett")) bo.MengeAufEtikett = Conversion.ToDecimal(dto["MengeAufEtikett"], true);
            if (dto.ContainsField("ReferenznummerAufEtikett")) bo.ReferenznummerAufEtikett = Conversion.ToString(dto["ReferenznummerAufEtikett"], true);
            if (dto.ContainsField("ReferenzzeichenAufEtikett")) bo.ReferenzzeichenAufEtikett = Conversion.ToString(dto["ReferenzzeichenAufEtikett"], true);

            // DataContainerSet Artikelchargenliste
            DataContainerSet dsetChargen = dto.GetChild("EtikettendruckChargen") as DataContainerSet;
            // A missing child, or one that is not a DataContainerSet, is skipped. The item's batch
            // list then stays as it was.
            if (dsetChargen != null)
            {
                foreach (DataContainer item in dsetChargen)
                {
                    MenuEtikettendruckChargenSerienNrItem itembo = new MenuEtikettendruckChargenSerienNrItem();
                    FillBoMenuEtikettendruckChargen(itembo, item);
                    // Rows are appended to the item's collection, not assigned as a new list.
                    bo.ArtikelChargenItems.Add(itembo);
                }
            }

            // DataContainerSet Seriennummernliste
            DataContainerSet dsetSeriennummern = dto.GetChild("EtikettendruckSeriennummern") as DataContainerSet;
            if (dsetSeriennummern != null)
            {
                foreach (DataContainer item in dsetSeriennummern)
                {
                    MenuEtikettendruckChargenSerienNrItem itembo = new MenuEtikettendruckChargenSerienNrItem();
                    FillBoMenuEtikettendruckSeriennummern(itembo, item);
                    bo.ArtikelSeriennummernItems.Add(itembo);
                }
            }

            // DataContainerSet Artikelchargenliste für Freeinput.. Keine bestehenden Chargen Datensätze, nur eingegebene
            DataContainerSet dsetChargenFreeInput = dto.GetChild("EtikettendruckChargenFreeInput") as DataContainerSet;
            if (dsetChargenFreeInput != null)
            {
                foreach (DataContainer item in dsetChargenFreeInput)
                {
                    MenuEtikettendruckChargenSerienNrItem itembo = new MenuEtikettendruckChargenSerienNrItem();
                    // Free-input batches reuse the batch mapper, so they get the same key
                    // derivation when the client sends no key.
                    FillBoMenuEtikettendruckChargen(itembo, item);
                    bo.ArtikelChargenItemsFreeInput.Add(itembo);
                }
            }

            // DataContainerSet Seriennummernliste für Freeinput.. Keine bestehenden Seriennummern Datensätze, nur eingegebene
            DataContainerSet dsetSeriennummernFreeInput = dto.GetChild("EtikettendruckSeriennummernFreeInput") as DataContainerSet;
            if (dsetSeriennummernFreeInput != null)
            {
                foreach (DataContainer item in dsetSeriennummernFreeInput)
                {
                    MenuEtikettendruckChargenSerienNrItem itembo = new MenuEtikettendruckChargenSerienNrItem();
                    FillBoMenuEtikettendruckSeriennummern(itembo, item);
                    bo.ArtikelSeriennummernItemsFreeInput.Add(itembo);
                }
            }

            // DataContainerSet Artikelvarianten..
            DataContainerSet dsetArtikelvarianten = dto.GetChild("EtikettendruckVarianten") as DataContainerSet;
            // Variant rows are read back with their display texts and sort values as well as the
            // id and quantity.
            if (dsetArtikelvarianten != null)
            {
                foreach (DataContainer item in dsetArtikelvarianten)
                {
                    MenuEtikettendruckVariantenItem itembo = new MenuEtikettendruckVariantenItem();
                    FillBoMenuEtikettendruckVarianten(itembo, item);
                    bo.ArtikelVariantenItems.Add(itembo);
                }
            }

            // DataContainerSet Artikelconfignach Grupe..
            DataContainerSet dsetArtikelconfig = dto.GetChild("EtikettendruckConfig") as DataContainerSet;
            if (dsetArtikelconfig != null)
            {
                foreach (DataContainer item in dsetArtikelconfig)
                {
                    MenuEtikettendruckConfigItem itembo = new MenuEtikettendruckConfigItem();
                    FillBoMenuEtikettendruckConfig(itembo, item);
                    bo.ConfigItems.Add(itembo);
                }
            }
        }

        /// <summary>
        /// Reads one batch row. No mode check is made on the way in, and the version stamp is not
        /// read.
        /// </summary>
        private static void FillBoMenuEtikettendruckChargen(MenuEtikettendruckChargenSerienNrItem bo, DataContainer dto)
        {
            bo.KeyValue = dto.KeyValue;
            bo.UuidValue = dto.UuidValue;

            if (dto.ContainsField("Mandant")) bo.Mandant = Conversion.ToInt16(dto["Mandant"]);
            if (dto.ContainsField("Artikelnummer")) bo.Artikelnummer = Conversion.ToString(dto["Artikelnummer"], false);
            if (dto.ContainsField("Charge")) bo.Charge = Conversion.ToString(dto["Charge"], false);
            if (dto.ContainsField("Verfallsdatum")) bo.Verfallsdatum = Conversion.ToDateTime(dto["Verfallsdatum"], true);
            if (dto.ContainsField("Menge")) bo.Menge = Conversion.ToInt32(dto["Menge"]);
            if (dto.ContainsField("Bestand")) bo.Bestand = Conversion.ToInt32(dto["Bestand"]);
            if (dto.ContainsField("ChargeSerienNrModus")) bo.ChargeSerienNrModus = Conversion.ToInt16(dto["ChargeSerienNrModus"]);
            // When the client sends a key that is null or whitespace, the key is built from the
            // article number and batch. For example, article "A100" with batch "C7" gives
            // "A100::C7", which is then Base64-encoded. A null article number formats as empty,
            // giving "::C7".
            if (String.IsNullOrWhiteSpace(bo.KeyValue)) bo.KeyValue = StringExtensions.Base64Encode(String.Format("{0}::{1}", bo.Artikelnummer, bo.Charge));
        }

        /// <summary>
        /// Reads one serial number row. It mirrors the batch reader but takes the serial number and
        /// selection flag instead.
        /// </summary>
        private static void FillBoMenuEtikettendruckSeriennummern(MenuEtikettendruckChargenSerienNrItem bo, DataContainer dto)
        {
            bo.KeyValue = dto.KeyValue;
            bo.UuidValue = dto.UuidValue;

            if (dto.ContainsField("Mandant")) bo.Mandant = Conversion.ToInt16(dto["Mandant"]);
            if (dto.ContainsField("Artikelnummer")) bo.Artikelnummer = Conversion.ToString(dto["Artikelnummer"], false);
            if (dto.ContainsField("Seriennummer")) bo.Seriennummer = Conversion.ToString(dto["Seriennummer"], false);
            if (dto.ContainsField("Ausgewaehlt")) bo.Ausgewaehlt = Conversion.ToBoolean(dto["Ausgewaehlt"]);
            if (dto.ContainsField("ChargeSerienNrModus")) bo.ChargeSerienNrModus = Conversion.ToInt16(dto["ChargeSerienNrModus"]);
            // The key is derived like the batch key, from "Artikelnummer::Seriennummer". Rows with
            // the same article and serial number therefore end up with equal keys.
            if (String.IsNullOrWhiteSpace(bo.KeyValue)) bo.KeyValue = StringExtensions.Base64Encode(String.Format("{0}::{1}", bo.Artikelnummer, bo.Seriennummer));
        }

        /// <summary>
        /// Reads one variant row. The key and UUID are taken as sent, and no key is derived when
        /// they are missing.
        /// </summary>
        private static void FillBoMenuEtikettendruckVarianten(MenuEtikettendruckVariantenItem bo, DataContainer dto)
        {
            bo.KeyValue = dto.KeyValue;
            bo.UuidValue = dto.UuidValue;

            if (dto.ContainsField("Mandant")) bo.Mandant = Conversion.ToInt16(dto["Mandant"]);
            if (dto.ContainsField("Artikelnummer")) bo.Artikelnummer = Conversion.ToString(dto["Artikelnummer"], false);
            if (dto.ContainsField(KeyField3)) bo.AuspraegungId = Conversion.ToInt32(dto[KeyField3]);
            if (dto.ContainsField("Matchcode")) bo.Matchcode = Conversion.ToString(dto["Matchcode"], false);
            if (dto.ContainsField("Bezeichnung1")) bo.Bezeichnung1 = Conversion.ToString(dto["Bezeichnung1"], false);
            if (dto.ContainsField("Bezeichnung2")) bo.Bezeichnung2 = Conversion.ToString(dto["Bezeichnung2"], false);
            if (dto.ContainsField("AuspraegungText")) bo.AuspraegungText = Conversion.ToString(dto["AuspraegungText"], false);
            if (dto.ContainsField("Auspraegung1Text")) bo.Auspraegung1Text = Conversion.ToString(dto["Auspraegung1Text"], false);
            if (dto.ContainsField("Auspraegung2Text")) bo.Auspraegung2Text = Conversion.ToString(dto["Auspraegung2Text"], false);
            if (dto.ContainsField("Sortierung1")) bo.Sortierung1 = Conversion.ToInt32(dto["Sortierung1"]);
            if (dto.ContainsField("Sortierung2")) bo.Sortierung2 = Conversion.ToInt32(dto["Sortierung2"]);
            if (dto.ContainsField("Menge")) bo.Menge = Conversion.ToInt32(dto["Menge"]);
        }

        /// <summary>
        /// Only configuration rows read back the version stamp. The connection, job and sub-job ids
        /// are read with ToInt32, matching how FillDto writes them as int.
        /// </summary>
        private static void FillBoMenuEtikettendruckConfig(MenuEtikettendruckConfigItem bo, DataContainer dto)
        {
            // Key and UUID are copied as sent. As with variants, no key is derived when the client
            // sends none.
            bo.KeyValue = dto.KeyValue;
            bo.UuidValue = dto.UuidValue;
            bo.VersionStamp = dto.VersionStamp;


            if (dto.ContainsField("Mandant")) bo.Mandant = Conversion.ToInt16(dto["Mandant"]);
            if (dto.ContainsField("ConnId")) bo.ConnId = Conversion.ToInt32(dto["ConnId"]);
            if (dto.ContainsField("DruckjobId")) bo.DruckjobId = Conversion.ToInt32(dto["DruckjobId"]);
            if (dto.ContainsField("DruckjobSubId")) bo.DruckjobSubId = Conversion.ToInt32(dto["DruckjobSubId"]);
            if (dto.ContainsField("Artikelnummer")) bo.Artikelnummer = Conversion.ToString(dto["Artikelnummer"], false);
            if (dto.ContainsField(KeyField3)) bo.AuspraegungId = Conversion.ToInt32(dto[KeyField3]);
            if (dto.ContainsField("Matchcode")) bo.Matchcode = Conversion.ToString(dto["Matchcode"], false);
            if (dto.ContainsField("AuspraegungText")) bo.AuspraegungText = Conversion.ToString(dto["AuspraegungText"], false);
            if (dto.ContainsField("Kto")) bo.Kto = Conversion.ToString(dto["Kto"], false);
            if (dto.ContainsField("KtoMatchcode")) bo.KtoMatchcode = Conversion.ToString(dto["KtoMatchcode"], false);
            // Faktor and Verfallsdatum are converted with the second argument false. The header's
            // decimal fields and the batch expiry date use true.
            if (dto.ContainsField("Faktor")) bo.Faktor = Conversion.ToDecimal(dto["Faktor"], false);
            if (dto.ContainsField("Anzahl")) bo.Anzahl = Conversion.ToInt32(dto["Anzahl"]);
            if (dto.ContainsField("Standardanzahl")) bo.Standardanzahl = Conversion.ToInt32(dto["Standardanzahl"]);
            if (dto.ContainsField("Bericht")) bo.Bericht = Conversion.ToString(dto["Bericht"], false);
            if (dto.ContainsField("Drucker")) bo.Drucker = Conversion.ToString(dto["Drucker"], false);
            if (dto.ContainsField("Id")) bo.Id = Conversion.ToInt32(dto["Id"]);
            if (dto.ContainsField("ChargeSeriennummer")) bo.ChargeSeriennummer = Conversion.ToString(dto["ChargeSeriennummer"], false);
            if (dto.ContainsField("Verfallsdatum")) bo.Verfallsdatum = Conversion.ToDateTime(dto["Verfallsdatum"], false);
        }
        #endregion Fills
    }
}
