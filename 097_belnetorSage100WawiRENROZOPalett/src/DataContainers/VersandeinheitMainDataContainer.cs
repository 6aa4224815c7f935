/*
 * Converts a shipping-unit business object (VersandeinheitMainContainer) into a generic
 * DataContainer and back. The conversion covers the two-part key, the version stamp, the header
 * fields, the user-defined fields, nine child collections and a GARRITIX hook. FillDto and
 * FillBoIntern hold the conversion logic; the public ToDataContainer, FillDataContainer,
 * FromDataContainer and FillBo methods only pick the target object and call them. Both directions
 * run in the same fixed order: client infos, key, stamp, header fields, user-defined fields,
 * children, and the hook last. Field and child names are plain strings, so each name written in
 * one direction must match the name read in the other. Any exception is logged and rethrown, and
 * an error reported by the hook is turned into an exception.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.RENROZO.Paletten;
using belnetor.Shared;
using belnetor.Shared.Data;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.GARRITIX;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers.Versandeinheiten;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten;

using Renlarex.Shared.RealTimeData.Common.Utilities;
using UserDefinedField = belnetor.Shared.Data.UserDefinedField;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers
{
    /// <summary>
    /// Data transfer form of one shipping unit, identified by the pair Versandeinheit and
    /// Belegjahr. Its nine child collections are stored as named children of the base container and
    /// exposed through the typed properties below.
    /// </summary>
    public class VersandeinheitMainDataContainer : Renlarex.Core.Data.DataContainer
    {
        #region static - constructor

        /// <summary>
        /// KeyField1 and KeyField2 are the dto field names that carry the two key parts as plain
        /// values, next to the encoded KeyValue.
        /// </summary>
        internal const string KeyField1 = "Versandeinheit";
        internal const string KeyField2 = "Belegjahr";
        internal const string KeyField3 = "";
        internal const string KeyField4 = "";
        internal const string KeyField5 = "";

        #endregion

        #region constructor

        /// <summary>
        /// Creates all nine child sets empty so that a fresh container never returns null from its
        /// getters. FillDataContainerChildren calls Clear on every set without a null check, so the
        /// sets must exist.
        /// </summary>
        public VersandeinheitMainDataContainer()
        {
            Positionen = new DataContainerSet<VersandeinheitPositionDataContainer>();
            ReferenzenEk = new DataContainerSet<VersandeinheitReferenzenEkVkDataContainer>();
            ReferenzenVk = new DataContainerSet<VersandeinheitReferenzenEkVkDataContainer>();
            Lagerbewegungen = new DataContainerSet<VersandeinheitLagerbewegungenDataContainer>();
            Rueckmeldungen = new DataContainerSet<VersandeinheitRueckmeldungenDataContainer>();
            KommissionierungIn = new DataContainerSet<VersandeinheitKommissionierungInOutDataContainer>();
            KommissionierungOut = new DataContainerSet<VersandeinheitKommissionierungInOutDataContainer>();
            ChildPaletten = new DataContainerSet<VersandeinheitChildPalettenDataContainer>();
            Tracking = new DataContainerSet<VersandeinheitTrackingDataContainer>();
        }

        /// <summary>
        /// After the base copy from dc, creates an empty set for any child that is still null. This
        /// keeps the rule that every child getter returns a usable set.
        /// </summary>
        public VersandeinheitMainDataContainer(DataContainer dc) : base(dc)
        {
            if (Positionen == null) Positionen = new DataContainerSet<VersandeinheitPositionDataContainer>();
            if (ReferenzenEk == null) ReferenzenEk = new DataContainerSet<VersandeinheitReferenzenEkVkDataContainer>();
            if (ReferenzenVk == null) ReferenzenVk = new DataContainerSet<VersandeinheitReferenzenEkVkDataContainer>();
            if (Lagerbewegungen == null) Lagerbewegungen = new DataContainerSet<VersandeinheitLagerbewegungenDataContainer>();
            if (Rueckmeldungen == null) Rueckmeldungen = new DataContainerSet<VersandeinheitRueckmeldungenDataContainer>();
            if (KommissionierungIn == null) KommissionierungIn = new DataContainerSet<VersandeinheitKommissionierungInOutDataContainer>();
            if (KommissionierungOut == null) KommissionierungOut = new DataContainerSet<VersandeinheitKommissionierungInOutDataContainer>();
            if (ChildPaletten == null) ChildPaletten = new DataContainerSet<VersandeinheitChildPalettenDataContainer>();
            if (Tracking == null) Tracking = new DataContainerSet<VersandeinheitTrackingDataContainer>();
        }

        #endregion

        #region Hilfsgeschichten

        /// <summary>
        /// Each child property reads and writes the base container's child under a fixed name.
        /// FillDataContainerChildren writes to the same names, so renaming one string without the
        /// other splits the data.
        /// </summary>
        public DataContainerSet<VersandeinheitPositionDataContainer> Positionen
        {
            get { return GetChild<DataContainerSet<VersandeinheitPositionDataContainer>>("Positionen"); }
            set { SetChild(value, "Positionen"); }
        }

        /// <summary>
        /// The stored name is "ReferenzenEK" with an upper-case EK, not the property name.
        /// ReferenzenEk and ReferenzenVk share one element type and are told apart only by this
        /// child name.
        /// </summary>
        public DataContainerSet<VersandeinheitReferenzenEkVkDataContainer> ReferenzenEk
        {
            get { return GetChild<DataContainerSet<VersandeinheitReferenzenEkVkDataContainer>>("ReferenzenEK"); }
            set { SetChild(value, "ReferenzenEK"); }
        }

        /// <summary>
        /// Stored under "ReferenzenVK"; it uses the same element type as ReferenzenEk, so only the
        /// name keeps purchase and sales references apart.
        /// </summary>
        public DataContainerSet<VersandeinheitReferenzenEkVkDataContainer> ReferenzenVk
        {
            get { return GetChild<DataContainerSet<VersandeinheitReferenzenEkVkDataContainer>>("ReferenzenVK"); }
            set { SetChild(value, "ReferenzenVK"); }
        }

        public DataContainerSet<VersandeinheitLagerbewegungenDataContainer> Lagerbewegungen
        {
            get { return GetChild<DataContainerSet<VersandeinheitLagerbewegungenDataContainer>>("Lagerbewegungen"); }
            set { SetChild(value, "Lagerbewegungen"); }
        }

        public DataContainerSet<VersandeinheitRueckmeldungenDataContainer> Rueckmeldungen
        {
            get { return GetChild<DataContainerSet<VersandeinheitRueckmeldungenDataContainer>>("Rueckmeldungen"); }
            set { SetChild(value, "Rueckmeldungen"); }
        }

        /// <summary>
        /// KommissionierungIn and KommissionierungOut share the element type
        /// VersandeinheitKommissionierungInOutDataContainer and are kept apart only by their child
        /// names.
        /// </summary>
        public DataContainerSet<VersandeinheitKommissionierungInOutDataContainer> KommissionierungIn
        {
            get { return GetChild<DataContainerSet<VersandeinheitKommissionierungInOutDataContainer>>("KommissionierungIn"); }
            set { SetChild(value, "KommissionierungIn"); }
        }

        public DataContainerSet<VersandeinheitKommissionierungInOutDataContainer> KommissionierungOut
        {
            get { return GetChild<DataContainerSet<VersandeinheitKommissionierungInOutDataContainer>>("KommissionierungOut"); }
            set { SetChild(value, "KommissionierungOut"); }
        }

        /// <summary>
        /// Child units are held as a set of VersandeinheitChildPalettenDataContainer items under
        /// the name "ChildPaletten".
        /// </summary>
        public DataContainerSet<VersandeinheitChildPalettenDataContainer> ChildPaletten
        {
            get { return GetChild<DataContainerSet<VersandeinheitChildPalettenDataContainer>>("ChildPaletten"); }
            set { SetChild(value, "ChildPaletten"); }
        }

        public DataContainerSet<VersandeinheitTrackingDataContainer> Tracking
        {
            get { return GetChild<DataContainerSet<VersandeinheitTrackingDataContainer>>("Tracking"); }
            set { SetChild(value, "Tracking"); }
        }

        #endregion

        #region static

        /// <summary>
        /// Builds a new container whose child sets start empty, then fills it from item through
        /// FillDto, including the GARRITIX hook. An exception from the fill leaves no container
        /// returned.
        /// </summary>
        public static VersandeinheitMainDataContainer ToDataContainer(Mandant man, VersandeinheitMainContainer item)
        {
            var c = new VersandeinheitMainDataContainer();
            c.FillDataContainer(man, item);
            return c;
        }

        #endregion

        #region Business Object -> DataContainer

        /// <summary>
        /// Fills this instance in place. Header fields are overwritten and every child set is
        /// cleared and rebuilt from bo.
        /// </summary>
        public void FillDataContainer(Mandant man, VersandeinheitMainContainer bo)
        {
            FillDto(man, this, bo);
        }

        /// <summary>
        /// Static form of the same fill for an existing dto. Because the child sets are cleared
        /// first, calling it twice does not duplicate child items.
        /// </summary>
        public static void FillDataContainer(Mandant man, VersandeinheitMainDataContainer dto, VersandeinheitMainContainer bo)
        {
            FillDto(man, dto, bo);
        }

        #endregion

        #region DataContainer -> Business Object

        /// <summary>
        /// Creates a new business object bound to man and copies this container into it through
        /// FillBoIntern.
        /// </summary>
        public VersandeinheitMainContainer FromDataContainer(Mandant man)
        {
            var c = new VersandeinheitMainContainer(man);
            FillBoIntern(man, c, this);
            return c;
        }

        /// <summary>
        /// Copies dto into an existing business object. All nine child lists of bo are cleared and
        /// rebuilt from dto, and header fields are overwritten.
        /// </summary>
        public static void FillBo(Mandant man, VersandeinheitMainContainer bo, VersandeinheitMainDataContainer dto)
        {
            FillBoIntern(man, bo, dto);
        }

        #endregion

        #region Fill - Helpers - small things

        /// <summary>
        /// Copies the business object into dto. The order is client infos, key and version stamp,
        /// header fields, UDFs, children, and last the GARRITIX hook, so the hook sees a fully filled
        /// container. Any exception is logged and rethrown unchanged.
        /// </summary>
        private static void FillDto(Mandant man, VersandeinheitMainDataContainer dto, VersandeinheitMainContainer bo)
        {
            try
            {
                //ClientInfos anhängen
                ParameterBag bag = bo.Bag;
                // Client infos from the business object's parameter bag are attached first, before
                // any field is written.
                DataContainerHelper.ClientInfosToContainer(ref bag, dto);

                // An unsaved unit with Versandeinheit 0 is always encoded as ("0","0"), whatever
                // its Belegjahr. Otherwise both numbers are encoded as decimal strings, for
                // example Versandeinheit 1234 and Belegjahr 5 become the parts "1234" and "5".
                dto.KeyValue = bo.Versandeinheit == 0 ?
                    DataContainerHelper.EncodeKeys("0", "0") :
                    DataContainerHelper.EncodeKeys(bo.Versandeinheit.ToString(),bo.Belegjahr.ToString()) ;

                // With no row timestamp, an 8-byte zero array is encoded so VersionStamp is never
                // null.
                if (bo.Timestamp != null)
                    dto.VersionStamp = ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode();
                else
                    dto.VersionStamp = ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();

                // The key parts are also written as ordinary fields. FillBoIntern does not read
                // them back; it takes the key only from KeyValue.
                dto.Fill(KeyField1, bo.Versandeinheit);
                dto.Fill(KeyField2, bo.Belegjahr);
                // Each header field goes under a fixed name that FillBoIntern reads back. Some
                // names differ from the property names, such as PalIDFormatiert stored as
                // "PalIdFormatiert", so changes must keep both methods in step.
                dto.Fill("PalID", bo.PalID);
                dto.Fill("VaterVersandeinheit", bo.VaterVersandeinheit);
                dto.Fill("VaterBelegjahr", bo.VaterBelegjahr);
                dto.Fill("VersandeinheitFormatiert", bo.VersandeinheitFormatiert);
                dto.Fill("PalIdFormatiert", bo.PalIDFormatiert);
                dto.Fill("VaterVersandeinheitFormatiert", bo.VaterVersandeinheitFormatiert);
                // Herstellungsdatum passes through ToNullableDateTime, so the dto holds a nullable
                // date rather than the raw value.
                dto.Fill("Herstellungsdatum", Conversion.ToNullableDateTime(bo.Herstellungsdatum));
                dto.Fill("HergestelltVon", bo.HergestelltVon);
                dto.Fill("HergestelltVonBenutzer", bo.HergestelltVonBenutzer);

                // LagerplatzID is stored under "LagerplatzTree", and the two descriptions under
                // "LagerplatzKurzBez" and "LagerplatzLangBez". FillBoIntern reads the same three
                // names.
                dto.Fill("LagerplatzTree", bo.LagerplatzID);
                dto.Fill("LagerplatzKurzBez", bo.LagerplatzKurzbezeichnung);
                dto.Fill("LagerplatzLangBez", bo.LagerplatzBezeichnung);

                dto.Fill("ProdAuftragNr", bo.ProdAuftragNr);
                dto.Fill("MaschinenNr", bo.MaschinenNr);
                dto.Fill("Lieferant", bo.Lieferant);
                dto.Fill("LieferantMatchcode", bo.LieferantMatchcode);
                dto.Fill("Kunde", bo.Kunde);
                dto.Fill("KundeMatchcode", bo.KundeMatchcode);
                // SchichtID goes in as "SchichtId" and is read back with GetNullableInt32, so a
                // missing value stays null on the way back.
                dto.Fill("SchichtId", bo.SchichtID);
                dto.Fill("Schichtart", bo.Schichtart);
                dto.Fill("Schichtnummer", bo.Schichtnummer);
                // The text properties LadungstraegerText and LagentrennerText are stored without
                // the "Text" suffix.
                dto.Fill("Ladungstraeger", bo.LadungstraegerText);
                dto.Fill("Lagentrenner", bo.LagentrennerText);
                dto.Fill("Langtext", bo.Langtext);

                //RFID
                dto.Fill("RFID", bo.RFID);
                // The RFID fields are copied unchanged. On the way back, all of them except
                // RfidGeprueftDatum and RfidChecked are read as strings.
                dto.Fill("RfidGeprueftDatum", bo.RFIDGeprueftDatum);
                dto.Fill("RfidFilterValue", bo.RfidFilterValue);
                dto.Fill("RfidCompanyPrefix", bo.RfidCompanyPrefix);
                dto.Fill("RfidHeader", bo.RfidHeader);
                dto.Fill("RfidPartition", bo.RfidPartition);
                dto.Fill("RfidSerialNr", bo.RfidSerialNr);
                dto.Fill("RfidUnallocated", bo.RfidUnallocated);
                dto.Fill("RfidChecked", bo.RfidChecked);

                // The enum is written as int. FillBoIntern reads it with ToInt16 and casts it
                // back, so enum values must fit in a short to round-trip.
                dto.Fill("FreigabeStatus", (int)bo.FreigabeStatus);
                dto.Fill("FreigabeStatusShow", bo.FreigabeStatusShow);
                dto.Fill("FreigabeStatusShowLong", bo.FreigabeStatusShowLong);
                dto.Fill("FreigabeDatum", Conversion.ToNullableDateTime(bo.Freigabedatum));
                dto.Fill("FreigegebenVon", bo.FreigegebenVon);

                dto.Fill("Sonderfreigabe", bo.Sonderfreigabe);
                dto.Fill("Sperrgrund", bo.Sperrgrund);
                dto.Fill("SperrgrundKommentar", bo.SperrgrundKommentar);
                // GUID is written as-is. FillBoIntern rebuilds it with new Guid(string), which
                // needs a parseable GUID text in this field.
                dto.Fill("GUID", bo.GUID);

                //UDFs
                if (VersandeinheitMainContainer.SupportsUserFields)
                {
                    // Only the user-defined fields that exist on bo are written. Each goes under
                    // "abaPaletten_" plus its field name, so a field "Farbe" becomes
                    // "abaPaletten_Farbe".
                    if (bo.UserDefinedFields.Any())
                    {
                        foreach (UserDefinedField udf in bo.UserDefinedFields)
                        {
                            string field = "abaPaletten_" + udf.Field;
                            // A null-like value is still written, as an explicit null, so the
                            // field exists in dto and FillBoIntern's ContainsField check finds it.
                            if (udf.Value.IsNullValue())
                                dto.Fill(field, null);
                            else
                            {
                                // A value that fails to convert is logged and missing from dto.
                                // The other fields are still filled.
                                try
                                {
                                    // Bool, DateTime and TextLine values are normalised here.
                                    // Decimal and every other type, Integer and List included, are
                                    // passed through unconverted.
                                    switch (udf.Type)
                                    {
                                        case UserDefinedFieldTypEnum.Bool:
                                            dto.Fill(field, Conversion.ToBoolean(udf.Value));
                                            break;
                                        case UserDefinedFieldTypEnum.DateTime:
                                            dto.Fill(field, Conversion.ToNullableDateTime(udf.Value));
                                            break;
                                        case UserDefinedFieldTypEnum.Decimal:
                                            dto.Fill(field, udf.Value);
                                            break;
                                        case UserDefinedFieldTypEnum.TextLine:
                                            dto.Fill(field, Conversion.ToString(udf.Value));
                                            break;
                                        default:
                                            dto.Fill(field, udf.Value);
                                            break;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    TraceLog.Logger.Error("Zusatzfeld " + field + ": " + ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
                                }
                            }

                        }
                    }
                }


                // The three flags are written as the strings "-1" and "0". FillBoIntern reads them
                // back with Conversion.ToBoolean.
                dto.Fill("IstInBestand", bo.IstInBestand ? "-1" : "0");
                dto.Fill("IstGeloescht", bo.IstGeloescht ? "-1" : "0");
                dto.Fill("Aktiv", bo.Aktiv ? "-1" : "0");

                // Children are filled after the header fields and before the hook, so the hook
                // sees complete child sets.
                FillDataContainerChildren(man, dto, bo);

                //Standard GARRITIX pro Hauptentity ausführen
                string garritix = "belnetorVersandeinheitMainContainerProxyVersandeinheitToContainer";
                // asi goes to the hook with the context; the checks below read what the hook reported.
                var asi = new ApplicationStateInfo();
                var dcmcontext = new GarritixContextVersandeinheitMainContainerProxy(bo, dto, asi, false);

                // The hook is looked up by this fixed name and runs on the fully filled dto. The
                // context gives it both bo and dto, and it reports problems through asi.
                man.ExecuteGARRITIX2(garritix, dcmcontext);

                // Reported errors turn into an ApplicationException carrying the summary and the
                // hook name; the catch below logs it and rethrows it. Entries that are not errors
                // are only logged as a warning, and the fill still counts as done.
                if (asi.NumberOfErrors > 0)
                {
                    throw new ApplicationException(String.Format("{0} - GARRITIX {1}", asi.GetDescriptionSummary(), garritix));
                }
                else if (asi.Any())
                    TraceLog.Logger.Warning(String.Format("{0} - GARRITIX {1}", asi.GetDescriptionSummary(), garritix));
            }
            catch (Exception ex)
            {
                // Every exception from the steps above, including the hook error, is logged with
                // its stack trace. The bare throw then passes the original exception on with its
                // stack intact.
                TraceLog.Logger.Error(ex.Message + " " + Environment.NewLine +
                                      "StackTrace:" + Environment.NewLine + ex.StackTrace);
                throw;
            }
        }

        /// <summary>
        /// Copies dto into the business object in the same order as FillDto, and runs the reverse
        /// GARRITIX hook last. Any exception is logged and rethrown.
        /// </summary>
        private static void FillBoIntern(Mandant man, VersandeinheitMainContainer bo, VersandeinheitMainDataContainer dto)
        {
            try
            {
                // Scratch string used only for parsing VaterVersandeinheit.
                string strTemp = null;

                //ClientInfos anhängen
                ParameterBag bag = bo.Bag;
                // Client infos are copied from dto back into bo's parameter bag first, mirroring
                // FillDto.
                DataContainerHelper.ContainerToClientInfos(ref bag, dto);

                //KeyValue laden. KeyValue nur holen wenn auch vorhanden
                string[] keys = DataContainerHelper.DecodeKeys(dto.KeyValue);
                // The key is applied only when KeyValue decodes to at least two parts; otherwise
                // bo keeps the key it already had. The ("0","0") key of an unsaved unit sets both
                // Versandeinheit and Belegjahr to 0.
                if (keys != null && keys.Length >= 2)
                {
                    bo.Versandeinheit = Conversion.ToInt64(keys[0]);
                    bo.Belegjahr =  Conversion.ToInt16(keys[1]);
                }
                // The timestamp is replaced only when a stamp is present. Since FillDto always
                // writes one, a round trip gives bo an 8-byte array even when it had no timestamp
                // before.
                if (dto.VersionStamp != null)
                    bo.Timestamp = ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());

                bo.PalID = Conversion.ToInt32(dto["PalID"]);
                // Reset first so that a missing, blank or non-numeric value ends as null instead
                // of keeping an earlier value. For example, "42" gives 42 and "abc" gives null.
                bo.VaterVersandeinheit = null;
                strTemp = Conversion.ToString(dto["VaterVersandeinheit"]);
                if (!String.IsNullOrWhiteSpace(strTemp))
                {
                    long vav;
                    if (Int64.TryParse(strTemp, out vav))
                        bo.VaterVersandeinheit = vav;
                }
                // The nullable header fields use the GetNullable readers, so an empty field
                // becomes null instead of 0.
                bo.VaterBelegjahr = dto.GetNullableInt16("VaterBelegjahr");
                bo.VersandeinheitFormatiert = Conversion.ToString(dto["VersandeinheitFormatiert"]);
                bo.PalIDFormatiert = Conversion.ToString(dto["PalIdFormatiert"]);
                bo.VaterVersandeinheitFormatiert = Conversion.ToString(dto["VaterVersandeinheitFormatiert"]);
                bo.HergestelltVon = Conversion.ToString(dto["HergestelltVon"]);
                bo.HergestelltVonBenutzer = Conversion.ToString(dto["HergestelltVonBenutzer"]);
                bo.Herstellungsdatum = Conversion.ToNullableDateTime(dto["Herstellungsdatum"]);
                // LagerplatzID is read from "LagerplatzTree" with ToInt32, so it is not nullable
                // like SchichtID.
                bo.LagerplatzID = Conversion.ToInt32(dto["LagerplatzTree"]);
                bo.LagerplatzKurzbezeichnung = Conversion.ToString(dto["LagerplatzKurzBez"]);
                bo.LagerplatzBezeichnung = Conversion.ToString(dto["LagerplatzLangBez"]);
                bo.ProdAuftragNr = dto.GetNullableInt32("ProdAuftragNr");
                bo.MaschinenNr = Conversion.ToString(dto["MaschinenNr"]);
                bo.Lieferant = Conversion.ToString(dto["Lieferant"]);
                bo.LieferantMatchcode = Conversion.ToString(dto["LieferantMatchcode"]);
                bo.Kunde = Conversion.ToString(dto["Kunde"]);
                bo.KundeMatchcode = Conversion.ToString(dto["KundeMatchcode"]);
                bo.SchichtID = dto.GetNullableInt32("SchichtId");
                bo.Schichtart = dto.GetNullableInt16("Schichtart");
                bo.Schichtnummer = dto.GetNullableInt16("Schichtnummer");
                bo.LadungstraegerText = Conversion.ToString(dto["Ladungstraeger"]);
                bo.LagentrennerText = Conversion.ToString(dto["Lagentrenner"]);
                bo.Langtext = Conversion.ToString(dto["Langtext"]);

                //RFID
                bo.RFID = Conversion.ToString(dto["RFID"]);
                bo.RfidGeprueftDatum = Conversion.ToNullableDateTime(dto["RfidGeprueftDatum"]);
                bo.RfidFilterValue = Conversion.ToString(dto["RfidFilterValue"]);
                bo.RfidCompanyPrefix = Conversion.ToString(dto["RfidCompanyPrefix"]);
                bo.RfidHeader = Conversion.ToString(dto["RfidHeader"]);
                bo.RfidPartition = Conversion.ToString(dto["RfidPartition"]);
                bo.RfidSerialNr = Conversion.ToString(dto["RfidSerialNr"]);
                bo.RfidUnallocated = Conversion.ToString(dto["RfidUnallocated"]);
                bo.RfidChecked = Conversion.ToBoolean(dto["RfidChecked"]);

                bo.Freigabedatum = Conversion.ToNullableDateTime(dto["FreigabeDatum"]);
                // Read as Int16 and cast to the enum with no range check, so any short value is
                // accepted.
                bo.FreigabeStatus = (FreigabeStatus)Conversion.ToInt16(dto["FreigabeStatus"]);
                bo.FreigabeStatusShow = Conversion.ToString(dto["FreigabeStatusShow"]);
                bo.FreigabeStatusShowLong = Conversion.ToString(dto["FreigabeStatusShowLong"]);
                bo.FreigegebenVon = Conversion.ToString(dto["FreigegebenVon"]);

                bo.Sonderfreigabe = dto.GetNullableInt32("Sonderfreigabe");
                bo.Sperrgrund = dto.GetNullableInt16("Sperrgrund");
                bo.SperrgrundKommentar = Conversion.ToString(dto["SperrgrundKommentar"]);
                // Conversion.ToString of the field is passed to new Guid. A missing or malformed
                // value throws, and the outer catch logs and rethrows it.
                bo.GUID = new Guid(Conversion.ToString(dto["GUID"]));

                //UDFs
                if (VersandeinheitMainContainer.SupportsUserFields)
                {
                    // The loop runs over bo's own user-defined fields, not over dto. Prefixed dto
                    // fields that match no field on bo are ignored.
                    if (bo.UserDefinedFields.Any())
                    {
                        foreach (UserDefinedField udf in bo.UserDefinedFields)
                        {
                            string field = "abaPaletten_" + udf.Field;
                            // A field absent from dto leaves that user-defined field with its
                            // current value.
                            if (dto.ContainsField(field))
                            {
                                // Both a null value and an empty string clear the field to DBNull.
                                if (dto[field].IsNullValue() || String.IsNullOrEmpty(Conversion.ToString(dto[field])))
                                {
                                    udf.Value = DBNull.Value;
                                }
                                else
                                {
                                    // A value that fails to convert is logged, and that UDF keeps
                                    // its previous value.
                                    try
                                    {
                                        switch (udf.Type)
                                        {
                                            case UserDefinedFieldTypEnum.Bool:
                                                // Bool is stored as the integer -1 or 0, matching
                                                // the "-1"/"0" form used for the header flags.
                                                udf.Value = Conversion.ToBoolean(dto[field]) ? -1 : 0;
                                                break;
                                            case UserDefinedFieldTypEnum.DateTime:
                                                // DateTime.MinValue is treated as no date and stored
                                                // as DBNull. Any other date is stored as a nullable
                                                // DateTime.
                                                if (Conversion.ToDateTime(dto[field]) == DateTime.MinValue)
                                                    udf.Value = DBNull.Value;
                                                else
                                                    udf.Value = Conversion.ToNullableDateTime(dto[field]);
                                                break;
                                            case UserDefinedFieldTypEnum.Decimal:
                                                udf.Value = Conversion.ToDecimal(dto[field]);
                                                break;
                                            // Integer and List fields are converted to Int32 here,
                                            // although FillDto passes them through unconverted.
                                            case UserDefinedFieldTypEnum.Integer:
                                            case UserDefinedFieldTypEnum.List:
                                                udf.Value = Conversion.ToInt32(dto[field]);
                                                break;
                                            case UserDefinedFieldTypEnum.TextLine:
                                                udf.Value = Conversion.ToString(dto[field]);
                                                break;
                                            default:
                                                udf.Value = Conversion.ToString(dto[field]);
                                                break;
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        TraceLog.Logger.Error("Zusatzfeld " + field + ": " + ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
                                    }
                                }
                            }
                        }
                    }
                }

                // The flags written as "-1"/"0" by FillDto are turned back into booleans here.
                bo.IstInBestand = Conversion.ToBoolean(dto["IstInBestand"]);
                bo.IstGeloescht = Conversion.ToBoolean(dto["IstGeloescht"]);
                bo.Aktiv = Conversion.ToBoolean(dto["Aktiv"]);

                //Übernahme Container
                FillFromDataContainerChildren(man, dto, bo);

                //Standard GARRITIX pro Hauptentity ausführen
                string garritix = "belnetorVersandeinheitMainContainerProxyContainerToVersandeinheit";
                var asi = new ApplicationStateInfo();
                var dcmcontext = new GarritixContextVersandeinheitMainContainerProxy(bo, dto, asi, false);

                // Reverse hook, called with the same context type as in FillDto; an error it
                // reports fails the whole conversion the same way.
                man.ExecuteGARRITIX2(garritix, dcmcontext);

                if (asi.NumberOfErrors > 0)
                {
                    throw new ApplicationException(asi.GetDescriptionSummary() + " - GARRITIX " + garritix);
                }
                else if (asi.Any())
                    TraceLog.Logger.Warning(asi.GetDescriptionSummary() + " - GARRITIX " + garritix);
            }
            catch (Exception ex)
            {
                TraceLog.Logger.Error(ex.Message + " "
                                      + Environment.NewLine + "StackTrace:"
                                      + Environment.NewLine + ex.StackTrace);
                throw;
            }
        }

        #endregion

        #region Fill - Helper - Child Entities of main entity

        /// <summary>
        /// Each of the nine collections is handled the same way. The step takes dto's existing set,
        /// clears it, adds one converted item per bo element and stores the set back under the name
        /// its getter reads. A null bo list leaves an empty set. Only the Positionen items receive
        /// man for their conversion.
        /// </summary>
        private static void FillDataContainerChildren(Mandant man, VersandeinheitMainDataContainer dto, VersandeinheitMainContainer bo)
        {
            //Positionen
            DataContainerSet<VersandeinheitPositionDataContainer> dcSet = dto.Positionen;
            // Clearing is needed because the static FillDataContainer can refill an existing dto.
            // Without it, earlier child items would stay and be duplicated.
            dcSet.Clear();
            IList<VersandeinheitPositionContainer> set = bo.Positionen;
            if (set != null)
                set.ForEach(p => dcSet.Add(VersandeinheitPositionDataContainer.ToDataContainer(man, p)));
            // Writes the set back under "Positionen", the same name the Positionen getter reads.
            dto.SetChild(dcSet, "Positionen");

            //ReferenzenEk
            DataContainerSet<VersandeinheitReferenzenEkVkDataContainer> dcSetEk = dto.ReferenzenEk;
            dcSetEk.Clear();
            IList<VersandeinheitReferenzenEkVkItem> refs = bo.ReferenzenEk;
            if (refs != null)
                refs.ForEach(p => dcSetEk.Add(VersandeinheitReferenzenEkVkDataContainer.ToDataContainer(p)));
            // The stored name must stay "ReferenzenEK" to match the ReferenzenEk getter.
            dto.SetChild(dcSetEk, "ReferenzenEK");

            //ReferenzenVk
            DataContainerSet<VersandeinheitReferenzenEkVkDataContainer> dcSetVk = dto.ReferenzenVk;
            dcSetVk.Clear();
            // The refs variable is reused for the sales references, which have the same element
            // type.
            refs = bo.ReferenzenVk;
            if (refs != null)
                refs.ForEach(p => dcSetVk.Add(VersandeinheitReferenzenEkVkDataContainer.ToDataContainer(p)));
            dto.SetChild(dcSetVk, "ReferenzenVK");

            //Lagerbewegungen
            DataContainerSet<VersandeinheitLagerbewegungenDataContainer> dcSet2 = dto.Lagerbewegungen;
            dcSet2.Clear();
            IList<VersandeinheitLagerbewegungenItem> lbs = bo.Lagerbewegungen;
            if (lbs != null)
                lbs.ForEach(p => dcSet2.Add(VersandeinheitLagerbewegungenDataContainer.ToDataContainer(p)));
            dto.SetChild(dcSet2, "Lagerbewegungen");

            //Rueckmeldungen
            DataContainerSet<VersandeinheitRueckmeldungenDataContainer> dcSet3 = dto.Rueckmeldungen;
            dcSet3.Clear();
            IList<VersandeinheitRueckmeldungenItem> rms = bo.Rueckmeldungen;
            if (rms != null)
                rms.ForEach(p => dcSet3.Add(VersandeinheitRueckmeldungenDataContainer.ToDataContainer(p)));
            dto.SetChild(dcSet3, "Rueckmeldungen");

            //KommissionierungIn
            DataContainerSet<VersandeinheitKommissionierungInOutDataContainer> dcSet4 = dto.KommissionierungIn;
            dcSet4.Clear();
            IList<VersandeinheitKommissionierungInOutItem> kmis = bo.KommissionierungIn;
            if (kmis != null)
                kmis.ForEach(p => dcSet4.Add(VersandeinheitKommissionierungInOutDataContainer.ToDataContainer(p)));
            dto.SetChild(dcSet4, "KommissionierungIn");

            //KommissionierungOut
            DataContainerSet<VersandeinheitKommissionierungInOutDataContainer> dcSet5 = dto.KommissionierungOut;
            dcSet5.Clear();
            IList<VersandeinheitKommissionierungInOutItem> kmos = bo.KommissionierungOut;
            if (kmos != null)
                kmos.ForEach(p => dcSet5.Add(VersandeinheitKommissionierungInOutDataContainer.ToDataContainer(p)));
            dto.SetChild(dcSet5, "KommissionierungOut");

            //ChildPaletten
            DataContainerSet<VersandeinheitChildPalettenDataContainer> dcSet6 = dto.ChildPaletten;
            dcSet6.Clear();
            IList<VersandeinheitChildPalettenItem> cps = bo.ChildPaletten;
            if (cps != null)
                cps.ForEach(p => dcSet6.Add(VersandeinheitChildPalettenDataContainer.ToDataContainer(p)));
            dto.SetChild(dcSet6, "ChildPaletten");

            //Tracking
            DataContainerSet<VersandeinheitTrackingDataContainer> dcSet7 = dto.Tracking;
            dcSet7.Clear();
            IList<VersandeinheitTrackingItem> trs = bo.Tracking;
            if (trs != null)
                trs.ForEach(p => dcSet7.Add(VersandeinheitTrackingDataContainer.ToDataContainer(p)));
            // Tracking is the last collection; after this line all nine child sets hold only what
            // bo provided.
            dto.SetChild(dcSet7, "Tracking"); 
        }

        /// <summary>
        /// The reverse of FillDataContainerChildren. Each bo list is cleared and refilled from the
        /// matching dto set through FromDataContainer(man). The bo lists are cleared without a null
        /// check, so bo must supply all nine lists, while a null dto set simply leaves the list
        /// empty.
        /// </summary>
        private static void FillFromDataContainerChildren(Mandant man, VersandeinheitMainDataContainer dto, VersandeinheitMainContainer bo)
        {
            IList<VersandeinheitPositionContainer> lid = bo.Positionen;
            // Existing positions are dropped before refilling, so bo ends with exactly the items
            // in dto.
            lid.Clear();
            if (dto.Positionen != null)
            {
                foreach (VersandeinheitPositionDataContainer p in dto.Positionen)
                {
                    VersandeinheitPositionContainer btmp = p.FromDataContainer(man);
                    lid.Add(btmp);
                }
            }

            IList<VersandeinheitReferenzenEkVkItem> refslEk = bo.ReferenzenEk;
            // Purchase and sales references are rebuilt into separate lists from the sets named
            // "ReferenzenEK" and "ReferenzenVK".
            refslEk.Clear();
            if (dto.ReferenzenEk != null)
            {
                foreach (VersandeinheitReferenzenEkVkDataContainer p in dto.ReferenzenEk)
                {
                    VersandeinheitReferenzenEkVkItem btmp = p.FromDataContainer(man);
                    refslEk.Add(btmp);
                }
            }

            IList<VersandeinheitReferenzenEkVkItem> refslVk = bo.ReferenzenVk;
            refslVk.Clear();
            if (dto.ReferenzenVk != null)
            {
                foreach (VersandeinheitReferenzenEkVkDataContainer p in dto.ReferenzenVk)
                {
                    VersandeinheitReferenzenEkVkItem btmp = p.FromDataContainer(man);
                    refslVk.Add(btmp);
                }
            }

            IList<VersandeinheitLagerbewegungenItem> lids = bo.Lagerbewegungen;
            lids.Clear();
            if (dto.Lagerbewegungen != null)
            {
                foreach (VersandeinheitLagerbewegungenDataContainer p in dto.Lagerbewegungen)
                {
                    VersandeinheitLagerbewegungenItem btmp = p.FromDataContainer(man);
                    lids.Add(btmp);
                }
            }

            IList<VersandeinheitRueckmeldungenItem> lias = bo.Rueckmeldungen;
            lias.Clear();
            if (dto.Rueckmeldungen != null)
            {
                foreach (VersandeinheitRueckmeldungenDataContainer p in dto.Rueckmeldungen)
                {
                    VersandeinheitRueckmeldungenItem btmp = p.FromDataContainer(man);
                    lias.Add(btmp);
                }
            }

            // KommissionierungIn and KommissionierungOut are filled from their own child sets even
            // though the item types are the same.
            IList<VersandeinheitKommissionierungInOutItem> lies = bo.KommissionierungIn;
            lies.Clear();
            if (dto.KommissionierungIn != null)
            {
                foreach (VersandeinheitKommissionierungInOutDataContainer p in dto.KommissionierungIn)
                {
                    VersandeinheitKommissionierungInOutItem btmp = p.FromDataContainer(man);
                    lies.Add(btmp);
                }
            }

            IList<VersandeinheitKommissionierungInOutItem> lis = bo.KommissionierungOut;
            lis.Clear();
            if (dto.KommissionierungOut != null)
            {
                foreach (VersandeinheitKommissionierungInOutDataContainer p in dto.KommissionierungOut)
                {
                    VersandeinheitKommissionierungInOutItem btmp = p.FromDataContainer(man);
                    lis.Add(btmp);
                }
            }

            IList<VersandeinheitChildPalettenItem> lis2 = bo.ChildPaletten;
            // Child units are rebuilt only from dto's ChildPaletten set, so units that were on bo
            // before and are missing from dto are dropped.
            lis2.Clear();
            if (dto.ChildPaletten != null)
            {
                foreach (VersandeinheitChildPalettenDataContainer p in dto.ChildPaletten)
                {
                    VersandeinheitChildPalettenItem btmp = p.FromDataContainer(man);
                    lis2.Add(btmp);
                }
            }

            IList<VersandeinheitTrackingItem> lisTrackings = bo.Tracking;
            // Tracking is rebuilt last; after this all nine bo lists mirror dto's child sets in
            // their order.
            lisTrackings.Clear();
            if (dto.Tracking != null)
            {
                foreach (VersandeinheitTrackingDataContainer p in dto.Tracking)
                {
                    VersandeinheitTrackingItem btmp = p.FromDataContainer(man);
                    lisTrackings.Add(btmp);
                }
            }
        }

        #endregion
    }
}
