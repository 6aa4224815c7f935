/*
 * Moves a bill-of-materials record and its element list between the generic real-time
 * DataContainer and the typed HandelsstuecklistenDataContainer that HandelsstuecklistenHelper
 * works on. Each public entry point takes the same path: FillBo copies the incoming record and its
 * Elemente child set into a fresh typed container, an optional helper call transforms or
 * recalculates it, and FillDto writes the result into a new DataContainer. Execute picks the
 * helper work by request.MethodName, Create serializes, and GetItem rebuilds a header from three
 * decoded key parts. Between calls the class keeps no state beyond its constants and the Mandant
 * value it passes to the helper.
 */
using System;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Belegsteuerung.RealTimeData.DataContainers;
using belnetor.Sage100.Wawi.Belegsteuerung.RealTimeData.Helper;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Utilities;

namespace belnetor.Sage100.Wawi.Belegsteuerung.RealTimeData.DataService
{
    /// <summary>
    /// Data service whose records are keyed by the three fields below. It maps each record field by
    /// field and leaves all calculation to HandelsstuecklistenHelper.
    /// </summary>
    public class HandelsstuecklistenDataService : DataServiceBase
    {
        /// <summary>
        /// The key field names are also data field names. FillDto and FillBo use KeyField1 and
        /// KeyField2 on both the header and each element, and PrepareMetadata registers all three
        /// as primary key fields.
        /// </summary>
        private const string KeyField1 = "Artikelnummer";
        private const string KeyField2 = "AuspraegungID";
        private const string KeyField3 = "ElementeJson";

        private const string UuidTag = "$uuid";
        private const string IsDirtyTag = "IsDirty";
        private const string IsSelectedTag = "IsSelected";
        private const string IsDeletedTag = "IsDeleted";
        private const string IsTemporarySavedTag = "IsTemporarySaved";

        /// <summary>
        /// Builds the result in one pass. Incoming data goes into a new typed container, and
        /// Serialize returns the container used from then on. That container is then written to a
        /// new DataContainer. Nothing is caught here, so a failing Serialize reaches the caller as
        /// an exception rather than as a failed result.
        /// </summary>
        public override DataActionResult<DataContainer> Create(DataActionRequest<DataContainer> request)
        {
            var bo = new HandelsstuecklistenDataContainer();
            var dto = new DataContainer();
            FillBo(bo, request.Data);
            bo = HandelsstuecklistenHelper.Serialize(bo);
            FillDto(dto, bo);

            return DataActionResult.Succeeded(dto);
        }

        public override DataServiceExecuteResponse Execute(DataServiceExecuteRequest request)
        {
            TraceLog.LogVerbose($"HandelsstuecklistenDataService.Execute");
            try
            {
                var bo = new HandelsstuecklistenDataContainer();
                var dto = new DataContainer();
                // Every method starts from the caller's current record, so each case changes only
                // what it is about. The dummy case, and any MethodName that is not listed, returns
                // this round trip unchanged apart from what FillDto adds, such as new uuids.
                FillBo(bo, request.Data);

                switch (request.MethodName)
                {
                    case "DataServiceExecuteHandelsstuecklistenDummy":
                        // do nothing
                        break;

                    case "DataServiceExecuteHandelsstuecklistenOpen":
                        // Values from the named parameters replace whatever FillBo copied into
                        // these three fields. This happens before the element list is rebuilt by
                        // Deserialize, which therefore works from these values.
                        bo.ElementeJson = ConversionHelper.ToString(request.NamedParameters.TryGetItem("PrimaryKeyValue1").Value);
                        bo.Artikelnummer = ConversionHelper.ToString(request.NamedParameters.TryGetItem("PrimaryKeyValue2").Value);
                        bo.AuspraegungID = ConversionHelper.ToInt32(request.NamedParameters.TryGetItem("PrimaryKeyValue3").Value);
                        bo = HandelsstuecklistenHelper.Deserialize(bo);
                        // Calculation runs after Deserialize, so it sees the elements just
                        // rebuilt. Afterwards every element is flagged Uebernehmen.
                        HandelsstuecklistenHelper.Calculate(Mandant, bo);
                        bo.Elemente.ForEach(p => p.Uebernehmen = true);
                        break;
                    
                    case "DataServiceExecuteHandelsstuecklistenDeserialize":
                        // Deserialize and Serialize return the container to continue with, so the
                        // result must be assigned back to bo or FillDto would write the old one.
                        bo = HandelsstuecklistenHelper.Deserialize(bo);
                        break;

                    case "DataServiceExecuteHandelsstuecklistenSerialize":
                        bo = HandelsstuecklistenHelper.Serialize(bo);
                        break;

                    case "DataServiceExecuteHandelsstuecklistenRecalcPosMenge":
                        HandelsstuecklistenHelper.Calculate(Mandant, bo);
                        break;

                    case "DataServiceExecuteHandelsstuecklistenRecalcMengeFaktor":
                        // Quantities are recalculated first and prices second, on the same
                        // container. Any price step that reads element quantities therefore sees
                        // the new ones.
                        HandelsstuecklistenHelper.RecalcElementMenge(Mandant, bo);
                        HandelsstuecklistenHelper.RecalcPreis(Mandant, bo);
                        break;

                    case "DataServiceExecuteHandelsstuecklistenRecalcEinzelpreis":
                        // Uses the same price recalculation as the case above, but with its third
                        // argument set to true and without recalculating element quantities first.
                        HandelsstuecklistenHelper.RecalcPreis(Mandant, bo, true);
                        break;

                    case "DataServiceExecuteHandelsstuecklistenAfterInsertElement":
                        var stueckliste = ConversionHelper.ToString(request.NamedParameters.TryGetItem("Stueckliste").Value);
                        var stuecklisteAuspraegungID = ConversionHelper.ToInt32(request.NamedParameters.TryGetItem("StuecklisteAuspraegungID").Value);
                        var artikelnummer = ConversionHelper.ToString(request.NamedParameters.TryGetItem(KeyField1).Value);
                        var auspraegungID = ConversionHelper.ToInt32(request.NamedParameters.TryGetItem(KeyField2).Value);
                        // Builds the key with the same GetKeyValue call that
                        // FillBoHandelsstuecklistenElement uses for elements without a key. The
                        // key handed to AfterInsertElement is therefore formed from the same four
                        // kinds of input as the keys of existing elements.
                        var keyValue = HandelsstuecklistenHelper.GetKeyValue(stueckliste, stuecklisteAuspraegungID, artikelnummer, auspraegungID);

                        HandelsstuecklistenHelper.AfterInsertElement(Mandant, bo, keyValue);
                        break;
                }

                // Reached only when no case threw. The container written is the one that a case
                // may have replaced.
                FillDto(dto, bo);

                return DataServiceExecuteResponse.SuccessResponse(dto);
            }
            catch (Exception e)
            {
                // Any failure in filling, in helper work or in writing back is logged together
                // with the method name. It is then returned as an error response instead of being
                // thrown on.
                TraceLog.LogError($"ERROR HandelsstuecklistenDataService.Execute.{request.MethodName} {e.Message}");

                return DataServiceExecuteResponse.ErrorResponse(e);
            }
        }

        public override DataActionResult<DataContainer> GetItem(DataActionRequest request)
        {
            // DecodeKeys runs before the try block, so only the conversions and filling below are
            // turned into a ServerError result.
            string[] values = DecodeKeys(request.Key);
            var dto = new DataContainer();

            try
            {
                // Key parts are read by position. With parts "4711", "3" and "abc", Artikelnummer
                // becomes "4711", AuspraegungID becomes 3 and ElementeJson becomes "abc". Fewer
                // than three parts make the index access throw, and the catch below reports that
                // as a server error. Only the key fields are set, and the element list is not
                // rebuilt from ElementeJson.
                var bo = new HandelsstuecklistenDataContainer
                {
                    Artikelnummer = ConversionHelper.ToString(values[0]),
                    AuspraegungID = ConversionHelper.ToInt32(values[1]),
                    ElementeJson = ConversionHelper.ToString(values[2]),
                };

                FillDto(dto, bo);

                return DataActionResult.Succeeded(dto);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                return DataActionResult.ServerError<DataContainer>(ex);
            }
        }

        /// <summary>
        /// Marks each key field as primary key field 1, 2 or 3. This happens only when the metadata
        /// is a DataStructure that actually contains a field of that name; otherwise the metadata
        /// is left as it is.
        /// </summary>
        public override void PrepareMetadata(DataObjectBase rawMetadata)
        {
            var metadataStr = rawMetadata as DataStructure;

            if (metadataStr != null)
            {
                if (!string.IsNullOrEmpty(KeyField1))
                {
                    var field = metadataStr.Fields.TryGetItem(KeyField1);

                    if (field != null)
                    {
                        metadataStr.PrimaryKeyField1 = KeyField1;
                    }
                }

                if (!string.IsNullOrEmpty(KeyField2))
                {
                    var field = metadataStr.Fields.TryGetItem(KeyField2);

                    if (field != null)
                    {
                        metadataStr.PrimaryKeyField2 = KeyField2;
                    }
                }

                if (!string.IsNullOrEmpty(KeyField3))
                {
                    var field = metadataStr.Fields.TryGetItem(KeyField3);

                    if (field != null)
                    {
                        metadataStr.PrimaryKeyField3 = KeyField3;
                    }
                }
            }
        }

        /// <summary>
        /// FillDto and FillBo are the only mapping routes the public methods use. A change to the
        /// mapping therefore belongs in the Handelsstueckliste methods below.
        /// </summary>
        private static void FillDto(DataContainer dto, HandelsstuecklistenDataContainer bo)
        {
            FillDtoHandelsstueckliste(dto, bo);
        }

        private static void FillBo(HandelsstuecklistenDataContainer bo, DataContainer dto)
        {
            FillBoHandelsstueckliste(bo, dto);
        }

        /// <summary>
        /// Writes the header fields, the key fields and the element set. bo is changed as well: an
        /// empty UuidValue is replaced by a new Guid string. Calling this twice for the same
        /// container therefore yields the same uuid both times.
        /// </summary>
        private static void FillDtoHandelsstueckliste(DataContainer dto, HandelsstuecklistenDataContainer bo)
        {
            dto.KeyValue = bo.KeyValue;
            if (string.IsNullOrEmpty(bo.UuidValue))
            {
                bo.UuidValue = Guid.NewGuid().ToString();
            }
            dto.UuidValue = bo.UuidValue;
            dto.VersionStamp = bo.VersionStamp;

            dto.Fill("BelID", bo.BelID);
            dto.Fill("BelPosID", bo.BelPosID);

            dto.Fill(KeyField1, bo.Artikelnummer);
            dto.Fill(KeyField2, bo.AuspraegungID);
            dto.Fill("Bezeichnung1", bo.Bezeichnung1);
            dto.Fill("Bezeichnung2", bo.Bezeichnung2);
            dto.Fill("AuspraegungText", bo.AuspraegungText);

            dto.Fill("Menge", bo.Menge);
            dto.Fill("MengeNks", bo.MengeNks);
            dto.Fill("Mengeneinheit", bo.Mengeneinheit);
            dto.Fill("MengeBasis", bo.MengeBasis);
            dto.Fill("MengeBasisNks", bo.MengeBasisNks);
            dto.Fill("MengeBasiseinheit", bo.MengeBasiseinheit);
            dto.Fill("MengeHandel", bo.MengeHandel);
            dto.Fill("MengeHandeleinheit", bo.MengeHandeleinheit);
            dto.Fill("MengeHandeleinheitNks", bo.MengeHandeleinheitNks);
            dto.Fill("UmrechnungsfaktorHandelME", bo.UmrechnungsfaktorHandelME);
            dto.Fill("MengeVerpackung", bo.MengeVerpackung);
            dto.Fill("MengeVerpackungseinheit", bo.MengeVerpackungseinheit);
            dto.Fill("MengeVerpackungseinheitNks", bo.MengeVerpackungseinheitNks);
            dto.Fill("UmrechnungsfaktorVerpackungME", bo.UmrechnungsfaktorVerpackungME);

            // Mengenart is read back by FillBoHandelsstueckliste, so it survives a round trip like
            // the quantity fields above.
            dto.Fill("Mengenart", bo.Mengenart);

            dto.Fill("Einzelpreis", bo.Einzelpreis);
            dto.Fill("EinzelpreisBerechnet", bo.EinzelpreisBerechnet);
            dto.Fill("EinzelpreisNks", bo.EinzelpreisNks);
            dto.Fill("IstEinzelpreisManuell", bo.IstEinzelpreisManuell);

            // ElementeJson is written as a plain field next to the Elemente child set, and this
            // method does not compare the two.
            dto.Fill(KeyField3, bo.ElementeJson);

            // A null Elemente list yields an empty set rather than a missing child, so readers of
            // the dto always find an Elemente set.
            var items = new DataContainerSet();
            if (bo.Elemente != null)
            {
                foreach (var item in bo.Elemente)
                {
                    var nested = new DataContainer();
                    FillDtoHandelsstuecklistenElement(nested, item);
                    items.Add(nested);
                }
            }

            // The old child is removed before the new set is attached, so the dto ends up holding
            // exactly the elements of bo.
            if (dto.ContainsChild("Elemente"))
                dto.RemoveChild("Elemente");
            dto.SetChild<DataContainerSet>(items, "Elemente");
        }

        /// <summary>
        /// Writes one element. As with the header, it assigns a new Guid to an element that has no
        /// uuid yet, and the element keeps that uuid.
        /// </summary>
        private static void FillDtoHandelsstuecklistenElement(DataContainer dto, HandelsstuecklistenElementeDataContainer bo)
        {
            dto.KeyValue = bo.KeyValue;
            if (string.IsNullOrEmpty(bo.UuidValue))
            {
                bo.UuidValue = Guid.NewGuid().ToString();
            }
            dto.UuidValue = bo.UuidValue;
            dto.VersionStamp = bo.VersionStamp;

            // Every element written is marked Existing, whatever its state was on input.
            dto.State = DataContainerState.Existing;

            dto.Fill("BelPosStID", bo.BelPosStID);
            dto.Fill("Stueckliste", bo.Stueckliste);
            dto.Fill("StuecklisteAuspraegungID", bo.StuecklisteAuspraegungID);

            dto.Fill(KeyField1, bo.Artikelnummer);
            dto.Fill(KeyField2, bo.AuspraegungID);
            dto.Fill("Bezeichnung1", bo.Bezeichnung1);
            dto.Fill("Bezeichnung2", bo.Bezeichnung2);
            dto.Fill("AuspraegungText", bo.AuspraegungText);
            dto.Fill("Referenz", bo.Referenz);

            dto.Fill("StuecklistenTyp", bo.StuecklistenTyp);

            dto.Fill("Einzelpreis", bo.Einzelpreis);
            dto.Fill("IstEinzelpreisManuell", bo.IstEinzelpreisManuell);
            dto.Fill("EinzelpreisNks", bo.EinzelpreisNks);
            dto.Fill("Gesamtpreis", bo.Gesamtpreis);
            // GesamtpreisBerechnet and MengeBasisBerechnet are written out but never read back by
            // FillBoHandelsstuecklistenElement. Any value a caller puts into them is not taken
            // over on the next call.
            dto.Fill("GesamtpreisBerechnet", bo.GesamtpreisBerechnet);

            dto.Fill("GesamtpreisInternEW", bo.GesamtpreisInternEW);

            dto.Fill("MengeFaktor", bo.MengeFaktor);
            dto.Fill("MengeBasis", bo.MengeBasis);
            dto.Fill("MengeBasisBerechnet", bo.MengeBasisBerechnet);
            dto.Fill("MengeBasiseinheit", bo.MengeBasiseinheit);
            dto.Fill("MengeBasisNks", bo.MengeBasisNks);

            dto.Fill("Preiseinheit", bo.Preiseinheit);

            dto.Fill("Sortierung", bo.Sortierung);

            // These three flags are read back on the next call, so the Uebernehmen flags set by
            // the open case travel with the record.
            dto.Fill("Loeschen", bo.Loeschen);
            dto.Fill("Einfuegen", bo.Einfuegen);
            dto.Fill("Uebernehmen", bo.Uebernehmen);
        }

        /// <summary>
        /// Copies only the fields present in dto, and missing fields keep the defaults of the new
        /// container. A caller can therefore send a partial record, for example only Menge, and
        /// still get a full record back.
        /// </summary>
        private static void FillBoHandelsstueckliste(HandelsstuecklistenDataContainer bo, DataContainer dto)
        {
            bo.KeyValue = dto.KeyValue;
            bo.UuidValue = dto.UuidValue;
            bo.VersionStamp = dto.VersionStamp;

            if (dto.ContainsField(KeyField1))
                bo.Artikelnummer = dto[KeyField1].ToString(true);
            if (dto.ContainsField(KeyField2))
                bo.AuspraegungID = dto[KeyField2].ToInt32();
            if (dto.ContainsField("Bezeichnung1"))
                bo.Bezeichnung1 = dto["Bezeichnung1"].ToString(true);
            if (dto.ContainsField("Bezeichnung2"))
                bo.Bezeichnung2 = dto["Bezeichnung2"].ToString(true);
            if (dto.ContainsField("AuspraegungText"))
                bo.AuspraegungText = dto["AuspraegungText"].ToString(true);

            if (dto.ContainsField("BelID"))
                bo.BelID = dto["BelID"].ToInt32();
            if (dto.ContainsField("BelPosID"))
                bo.BelPosID = dto["BelPosID"].ToInt32();

            if (dto.ContainsField("Menge"))
                bo.Menge = dto["Menge"].ToDecimal(true);
            if (dto.ContainsField("MengeNks"))
                bo.MengeNks = dto["MengeNks"].ToInt16();
            if (dto.ContainsField("Mengeneinheit"))
                bo.Mengeneinheit = dto["Mengeneinheit"].ToString(true);

            if (dto.ContainsField("MengeBasis"))
                bo.MengeBasis = dto["MengeBasis"].ToDecimal(true);
            if (dto.ContainsField("MengeBasisNks"))
                bo.MengeBasisNks = dto["MengeBasisNks"].ToInt16();
            if (dto.ContainsField("Mengenart"))
                bo.Mengenart = dto["Mengenart"].ToInt16();
            if (dto.ContainsField("MengeBasiseinheit"))
                bo.MengeBasiseinheit = dto["MengeBasiseinheit"].ToString(true);

            if (dto.ContainsField("MengeHandel"))
                bo.MengeHandel = dto["MengeHandel"].ToDecimal(true);
            if (dto.ContainsField("MengeHandeleinheit"))
                bo.MengeHandeleinheit = dto["MengeHandeleinheit"].ToString(true);
            if (dto.ContainsField("MengeHandeleinheitNks"))
                bo.MengeHandeleinheitNks = dto["MengeHandeleinheitNks"].ToInt16();
            if (dto.ContainsField("UmrechnungsfaktorHandelME"))
                bo.UmrechnungsfaktorHandelME = dto["UmrechnungsfaktorHandelME"].ToDecimal(true);

            if (dto.ContainsField("MengeVerpackung"))
                bo.MengeVerpackung = dto["MengeVerpackung"].ToDecimal(true);
            if (dto.ContainsField("MengeVerpackungseinheit"))
                bo.MengeVerpackungseinheit = dto["MengeVerpackungseinheit"].ToString(true);
            if (dto.ContainsField("MengeVerpackungseinheitNks"))
                bo.MengeVerpackungseinheitNks = dto["MengeVerpackungseinheitNks"].ToInt16();
            if (dto.ContainsField("UmrechnungsfaktorVerpackungME"))
                bo.UmrechnungsfaktorVerpackungME = dto["UmrechnungsfaktorVerpackungME"].ToDecimal(true);

            if (dto.ContainsField("Einzelpreis"))
                bo.Einzelpreis = dto["Einzelpreis"].ToDecimal(true);
            if (dto.ContainsField("EinzelpreisBerechnet"))
                bo.EinzelpreisBerechnet = dto["EinzelpreisBerechnet"].ToDecimal(true);
            if (dto.ContainsField("EinzelpreisNks"))
                bo.EinzelpreisNks = dto["EinzelpreisNks"].ToInt16();
            if (dto.ContainsField("IstEinzelpreisManuell"))
                bo.IstEinzelpreisManuell = dto["IstEinzelpreisManuell"].ToBoolean();

            if (dto.ContainsField(KeyField3))
                bo.ElementeJson = dto[KeyField3].ToString(true);

            // Elements are appended to bo.Elemente, which must already be a list when this runs. A
            // dto without an Elemente set leaves the list as the container created it.
            if (dto.GetChild("Elemente") is DataContainerSet items)
            {
                foreach (DataContainer dto2 in items)
                {
                    var bo2 = new HandelsstuecklistenElementeDataContainer();
                    FillBoHandelsstuecklistenElement(bo2, dto2);
                    bo.Elemente.Add(bo2);
                }
            }
        }

        /// <summary>
        /// Reads one element. Unlike the header, it does not take over VersionStamp, and it reads
        /// only the fields that are present.
        /// </summary>
        private static void FillBoHandelsstuecklistenElement(HandelsstuecklistenElementeDataContainer bo, DataContainer dto)
        {
            bo.KeyValue = dto.KeyValue;
            bo.UuidValue = dto.UuidValue;

            if (dto.ContainsField("BelPosStID"))
                bo.BelPosStID = dto["BelPosStID"].ToInt32();
            if (dto.ContainsField("Stueckliste"))
                bo.Stueckliste = dto["Stueckliste"].ToString(true);
            if (dto.ContainsField("StuecklisteAuspraegungID"))
                bo.StuecklisteAuspraegungID = dto["StuecklisteAuspraegungID"].ToInt32();

            if (dto.ContainsField(KeyField1))
                bo.Artikelnummer = dto[KeyField1].ToString(true);
            if (dto.ContainsField(KeyField2))
                bo.AuspraegungID = dto[KeyField2].ToInt32();
            if (dto.ContainsField("Bezeichnung1"))
                bo.Bezeichnung1 = dto["Bezeichnung1"].ToString(true);
            if (dto.ContainsField("Bezeichnung2"))
                bo.Bezeichnung2 = dto["Bezeichnung2"].ToString(true);
            if (dto.ContainsField("AuspraegungText"))
                bo.AuspraegungText = dto["AuspraegungText"].ToString(true);
            if (dto.ContainsField("Referenz"))
                bo.Referenz = dto["Referenz"].ToInt32();

            if (dto.ContainsField("StuecklistenTyp"))
                bo.StuecklistenTyp = dto["StuecklistenTyp"].ToInt16();

            if (dto.ContainsField("Einzelpreis"))
                bo.Einzelpreis = dto["Einzelpreis"].ToDecimal(true);
            if (dto.ContainsField("IstEinzelpreisManuell"))
                bo.IstEinzelpreisManuell = dto["IstEinzelpreisManuell"].ToBoolean();
            if (dto.ContainsField("EinzelpreisNks"))
                bo.EinzelpreisNks = dto["EinzelpreisNks"].ToInt16();
            if (dto.ContainsField("Gesamtpreis"))
                bo.Gesamtpreis = dto["Gesamtpreis"].ToDecimal(true);
            if (dto.ContainsField("GesamtpreisInternEW"))
                bo.GesamtpreisInternEW = dto["GesamtpreisInternEW"].ToDecimal(true);

            if (dto.ContainsField("MengeFaktor"))
                bo.MengeFaktor = dto["MengeFaktor"].ToDecimal(true);
            if (dto.ContainsField("MengeBasis"))
                bo.MengeBasis = dto["MengeBasis"].ToDecimal(true);
            if (dto.ContainsField("MengeBasiseinheit"))
                bo.MengeBasiseinheit = dto["MengeBasiseinheit"].ToString(true);
            if (dto.ContainsField("MengeBasisNks"))
                bo.MengeBasisNks = dto["MengeBasisNks"].ToInt16();

            if (dto.ContainsField("Preiseinheit"))
                bo.Preiseinheit = dto["Preiseinheit"].ToInt32();

            if (dto.ContainsField("Sortierung"))
                bo.Sortierung = dto["Sortierung"].ToInt32();

            if (dto.ContainsField("Loeschen"))
                bo.Loeschen = dto["Loeschen"].ToBoolean();
            if (dto.ContainsField("Einfuegen"))
                bo.Einfuegen = dto["Einfuegen"].ToBoolean();
            if (dto.ContainsField("Uebernehmen"))
                bo.Uebernehmen = dto["Uebernehmen"].ToBoolean();

            // Runs last because the key is derived from four fields read above. An element whose
            // key is empty or only whitespace gets one built from Stueckliste,
            // StuecklisteAuspraegungID, Artikelnummer and AuspraegungID.
            if (string.IsNullOrWhiteSpace(bo.KeyValue))
                bo.KeyValue = HandelsstuecklistenHelper.GetKeyValue(bo.Stueckliste, bo.StuecklisteAuspraegungID, bo.Artikelnummer, bo.AuspraegungID);
        }
    }
}
