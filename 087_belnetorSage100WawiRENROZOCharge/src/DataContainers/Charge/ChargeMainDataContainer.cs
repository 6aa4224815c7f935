/*
 * Converts a ChargeMainContainer business object, including fifteen child collections, to and from
 * a generic container of fields and child sets. ToDataContainer and both FillDataContainer
 * overloads end in FillDto. FillDto writes the composite key, version stamp, single fields,
 * prefixed custom fields, the inactive flag and every child set, then runs a GARRITIX2 hook.
 * FromDataContainer and FillBo end in FillBoIntern, which reads the same parts back in the same
 * order and then runs its own hook. Both directions replace child collections wholesale rather
 * than merging them, and both log any exception with its stack trace before rethrowing it.
 */
using System;
using System.Linq;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataContainers.Charge;

/// <summary>
/// Exchange object for the <see cref="belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge.ChargeMainContainer"/> class
/// </summary>
public class ChargeMainDataContainer : DataContainer
{
    #region Key fields
    /// <summary>
    /// Produktnummer (keyField).
    /// </summary>
    internal const String KeyField1 = "Artikel";

    /// <summary>
    /// Charge (keyField).
    /// </summary>
    internal const String KeyField2 = "Charge";

    /// <summary>
    /// AuspraegungID (keyField)
    /// </summary>
    internal const String KeyField3 = "AuspraegungID";

    #endregion

    #region Constructors
    /// <summary>
    /// Default constructor
    /// </summary>
    public ChargeMainDataContainer()
        : base()
    {
        // All fifteen child sets start empty, so FillDataContainerChildren can read each one
        // through its property and call Clear and Add on it without a null check.
        Analysen = new DataContainerSet<ChargeAnalysenDataContainer>();
        // ReferenzenEk and ReferenzenVk share one element type; only the child key used by their
        // properties keeps the two apart.
        ReferenzenEk = new DataContainerSet<ChargeReferenzenEkVkDataContainer>();
        ReferenzenVk = new DataContainerSet<ChargeReferenzenEkVkDataContainer>();
        Kommissionierung = new DataContainerSet<ChargeKommissionierungDataContainer>();
        Lagerbewegungen = new DataContainerSet<ChargeLagerbewegungenDataContainer>();
        Seriennummern = new DataContainerSet<ChargeSeriennummernDataContainer>();
        Sperrgruende = new DataContainerSet<ChargeSperrgruendeDataContainer>();
        Sonderfreigaben = new DataContainerSet<ChargeSonderfreigabenDataContainer>();
        Versandeinheiten = new DataContainerSet<ChargeVersandeinheitenDataContainer>();
        // WareneinsatzIn and WareneinsatzOut also share an element type, as do the two SerienNr
        // sets below.
        WareneinsatzIn = new DataContainerSet<WareneinsatzInOutDataContainer>();
        WareneinsatzOut = new DataContainerSet<WareneinsatzInOutDataContainer>();
        SerienNrWareneinsatzIn = new DataContainerSet<ChargeSerienNrWareneinsatzInOutDataContainer>();
        SerienNrWareneinsatzOut = new DataContainerSet<ChargeSerienNrWareneinsatzInOutDataContainer>();
        VerpackVOrder = new DataContainerSet<ChargeVerpackungVOrderDataContainer>();
        VerpackVStatistik = new DataContainerSet<ChargeVerpackungVStatistikDataContainer>();
    }

    /// <summary>
    /// Copy constructor from DataContainer to explicit typed DataContainer
    /// </summary>
    public ChargeMainDataContainer(DataContainer dc)
        : base(dc)
    {
        // Children that are already present after base(dc) are kept as they are. Only the ones
        // still null are replaced by empty sets, which gives the same non-null guarantee as the
        // default constructor.
        if (Analysen == null) Analysen = new DataContainerSet<ChargeAnalysenDataContainer>();
        if (ReferenzenEk == null) ReferenzenEk = new DataContainerSet<ChargeReferenzenEkVkDataContainer>();
        if (ReferenzenVk == null) ReferenzenVk = new DataContainerSet<ChargeReferenzenEkVkDataContainer>();
        if (Kommissionierung == null) Kommissionierung = new DataContainerSet<ChargeKommissionierungDataContainer>();
        if (Lagerbewegungen == null) Lagerbewegungen = new DataContainerSet<ChargeLagerbewegungenDataContainer>();
        if (Seriennummern == null) Seriennummern = new DataContainerSet<ChargeSeriennummernDataContainer>();
        if (Sperrgruende == null) Sperrgruende = new DataContainerSet<ChargeSperrgruendeDataContainer>();
        if (Sonderfreigaben == null) Sonderfreigaben = new DataContainerSet<ChargeSonderfreigabenDataContainer>();
        if (Versandeinheiten == null) Versandeinheiten = new DataContainerSet<ChargeVersandeinheitenDataContainer>();
        if (WareneinsatzIn == null) WareneinsatzIn = new DataContainerSet<WareneinsatzInOutDataContainer>();
        if (WareneinsatzOut == null) WareneinsatzOut = new DataContainerSet<WareneinsatzInOutDataContainer>();
        if (SerienNrWareneinsatzIn == null) SerienNrWareneinsatzIn = new DataContainerSet<ChargeSerienNrWareneinsatzInOutDataContainer>();
        if (SerienNrWareneinsatzOut == null) SerienNrWareneinsatzOut = new DataContainerSet<ChargeSerienNrWareneinsatzInOutDataContainer>();
        if (VerpackVOrder == null) VerpackVOrder = new DataContainerSet<ChargeVerpackungVOrderDataContainer>();
        if (VerpackVStatistik == null) VerpackVStatistik = new DataContainerSet<ChargeVerpackungVStatistikDataContainer>();
    }
    #endregion

    #region Properties

    /// <summary>
    /// Analysen
    /// </summary>
    public DataContainerSet<ChargeAnalysenDataContainer> Analysen
    {
        // The child key matches the property name here. FillDataContainerChildren passes the same
        // string to SetChild, so renaming the key means changing both places.
        get { return GetChild<DataContainerSet<ChargeAnalysenDataContainer>>("Analysen"); }
        set { SetChild(value, "Analysen"); }
    }

    /// <summary>
    /// Referenzen EK
    /// </summary>
    public DataContainerSet<ChargeReferenzenEkVkDataContainer> ReferenzenEk
    {
        // The key spells EK in capitals while the property ends in Ek. FillDataContainerChildren
        // uses the same capitalised key, and both must stay identical or the getter reads a
        // different child from the one that was written.
        get { return GetChild<DataContainerSet<ChargeReferenzenEkVkDataContainer>>("ReferenzenEK"); }
        set { SetChild(value, "ReferenzenEK"); }
    }

    /// <summary>
    /// Referenzen VK
    /// </summary>
    public DataContainerSet<ChargeReferenzenEkVkDataContainer> ReferenzenVk
    {
        // Capitalised VK key, kept identical to the one used in FillDataContainerChildren.
        get { return GetChild<DataContainerSet<ChargeReferenzenEkVkDataContainer>>("ReferenzenVK"); }
        set { SetChild(value, "ReferenzenVK"); }
    }

    /// <summary>
    /// Komissionierung
    /// </summary>
    public DataContainerSet<ChargeKommissionierungDataContainer> Kommissionierung
    {
        // The property and key are singular Kommissionierung, while the business-object collection
        // it maps to in both fill methods is Kommissionierungen.
        get { return GetChild<DataContainerSet<ChargeKommissionierungDataContainer>>("Kommissionierung"); }
        set { SetChild(value, "Kommissionierung"); }
    }

    /// <summary>
    /// Lagerbewegungen
    /// </summary>
    public DataContainerSet<ChargeLagerbewegungenDataContainer> Lagerbewegungen
    {
        get { return GetChild<DataContainerSet<ChargeLagerbewegungenDataContainer>>("Lagerbewegungen"); }
        set { SetChild(value, "Lagerbewegungen"); }
    }

    /// <summary>
    /// Seriennummern
    /// </summary>
    public DataContainerSet<ChargeSeriennummernDataContainer> Seriennummern
    {
        get { return GetChild<DataContainerSet<ChargeSeriennummernDataContainer>>("Seriennummern"); }
        set { SetChild(value, "Seriennummern"); }
    }

    /// <summary>
    /// Sperrgruende
    /// </summary>
    public DataContainerSet<ChargeSperrgruendeDataContainer> Sperrgruende
    {
        get { return GetChild<DataContainerSet<ChargeSperrgruendeDataContainer>>("Sperrgruende"); }
        set { SetChild(value, "Sperrgruende"); }
    }

    /// <summary>
    /// Sonderfreigaben
    /// </summary>
    public DataContainerSet<ChargeSonderfreigabenDataContainer> Sonderfreigaben
    {
        get { return GetChild<DataContainerSet<ChargeSonderfreigabenDataContainer>>("Sonderfreigaben"); }
        set { SetChild(value, "Sonderfreigaben"); }
    }

    /// <summary>
    /// Versandeinheiten
    /// </summary>
    public DataContainerSet<ChargeVersandeinheitenDataContainer> Versandeinheiten
    {
        get { return GetChild<DataContainerSet<ChargeVersandeinheitenDataContainer>>("Versandeinheiten"); }
        set { SetChild(value, "Versandeinheiten"); }
    }

    /// <summary>
    /// WareneinsatzIn
    /// </summary>
    public DataContainerSet<WareneinsatzInOutDataContainer> WareneinsatzIn
    {
        get { return GetChild<DataContainerSet<WareneinsatzInOutDataContainer>>("WareneinsatzIn"); }
        set { SetChild(value, "WareneinsatzIn"); }
    }

    /// <summary>
    /// WareneinsatzOut
    /// </summary>
    public DataContainerSet<WareneinsatzInOutDataContainer> WareneinsatzOut
    {
        get { return GetChild<DataContainerSet<WareneinsatzInOutDataContainer>>("WareneinsatzOut"); }
        set { SetChild(value, "WareneinsatzOut"); }
	}

    /// <summary>
    /// SerienNrWareneinsatzIn
    /// </summary>
    public DataContainerSet<ChargeSerienNrWareneinsatzInOutDataContainer> SerienNrWareneinsatzIn
    {
        get { return GetChild<DataContainerSet<ChargeSerienNrWareneinsatzInOutDataContainer>>("SerienNrWareneinsatzIn"); }
        set { SetChild(value, "SerienNrWareneinsatzIn"); }
    }

    /// <summary>
    /// SerienNrWareneinsatzOut
    /// </summary>
    public DataContainerSet<ChargeSerienNrWareneinsatzInOutDataContainer> SerienNrWareneinsatzOut
    {
        get { return GetChild<DataContainerSet<ChargeSerienNrWareneinsatzInOutDataContainer>>("SerienNrWareneinsatzOut"); }
        set { SetChild(value, "SerienNrWareneinsatzOut"); }
    }

    /// <summary>
    /// Verpackungsvorschriften VOrder
    /// </summary>
    public DataContainerSet<ChargeVerpackungVOrderDataContainer> VerpackVOrder
    {
        get { return GetChild<DataContainerSet<ChargeVerpackungVOrderDataContainer>>("VerpackVOrder"); }
        set { SetChild(value, "VerpackVOrder"); }
    }

    /// <summary>
    /// Verpackungsstatistik VStatistik
    /// </summary>
    public DataContainerSet<ChargeVerpackungVStatistikDataContainer> VerpackVStatistik
    {
        get { return GetChild<DataContainerSet<ChargeVerpackungVStatistikDataContainer>>("VerpackVStatistik"); }
        set { SetChild(value, "VerpackVStatistik"); }
    }

    #endregion

    #region DataContainer Conversions

    /// <summary>
    /// Wandelt die BO in ein DataContainer-Object
    /// </summary>
    /// <param name="man">Mandant</param>
    /// <param name="item">BO Item</param>
    /// <returns></returns>
    public static Charge.ChargeMainDataContainer ToDataContainer(Renlarex.OfficeLine.Engine.Mandant man, belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge.ChargeMainContainer item)
    {
        // Starts from a freshly constructed container whose fifteen child sets are empty, then
        // fills it from item through FillDto.
        var dto = new ChargeMainDataContainer();
        dto.FillDataContainer(man, item);
        return dto;
    }

    /// <summary>
    /// Füllen des Data-Containers vom (BO).
    /// </summary>
    /// <param name="man">Mandant.</param>
    /// <param name="bo">Business-Object.</param>
    public void FillDataContainer(Renlarex.OfficeLine.Engine.Mandant man, belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge.ChargeMainContainer bo)
    {
        // The instance and static overloads both end in FillDto; this one fills the current
        // container in place.
        FillDto(man, this, bo);
    }

    /// <summary>
    /// Füllen des Data-Containers vom (BO).
    /// </summary>
    /// <param name="man">Mandant.</param>
    /// <param name="dto">Data-Container.</param>
    /// <param name="bo">Business-Object.</param>
    public static void FillDataContainer(Renlarex.OfficeLine.Engine.Mandant man, ChargeMainDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge.ChargeMainContainer bo)
    {
        FillDto(man, dto, bo);
    }

    /// <summary>
    /// Erzeugt das Business-Object vom Data-Container.
    /// </summary>
    /// <param name="man">Mandant.</param>
    /// <returns></returns>
    public belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge.ChargeMainContainer FromDataContainer(Renlarex.OfficeLine.Engine.Mandant man)
    {
        // The new business object is created for the given Mandant before FillBoIntern overwrites
        // its key, fields and child collections from this container.
        var bo = new belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge.ChargeMainContainer(man);
        FillBoIntern(man, bo, this);
        return bo;
    }

    /// <summary>
    /// Füllen des Business-Objects vom Data-Container.
    /// </summary>
    /// <param name="man">Mandant.</param>
    /// <param name="bo">Business-Object.</param>
    /// <param name="dto">Data-Container.</param>
    public static void FillBo(Renlarex.OfficeLine.Engine.Mandant man, belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge.ChargeMainContainer bo, ChargeMainDataContainer dto)
    {
        // Fills an existing business object. Fields the container lacks are handled field by field
        // in FillBoIntern, so some keep their current value and others are overwritten.
        FillBoIntern(man, bo, dto);
    }

    /// <summary>
    /// Writes bo into dto in a fixed order: client infos from bo.Bag, key, version stamp, single
    /// fields, custom fields, inactive flag, child sets, and last the GARRITIX2 hook, which
    /// therefore receives a fully filled container.
    /// </summary>
    private static void FillDto(Renlarex.OfficeLine.Engine.Mandant man, ChargeMainDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge.ChargeMainContainer bo)
    {
        try
        {
            // The key set below encodes Artikel, Charge and AuspraegungId in that order. For
            // example, Artikel "A1", Charge "C7" and AuspraegungId 3 give the parts "A1", "C7",
            // "3". When Artikel is null, the fixed triple of empty, empty, "0" is used and Charge
            // is ignored. The stamp below encodes bo.Timestamp, or a zero-filled 8-byte array when
            // it is null, so VersionStamp is set in both cases.
            var p = bo.Bag;
            // Copies the client information held in bo.Bag into the container before any field is
            // written.
            DataContainerHelper.ClientInfosToContainer(ref p, dto);

            // Schlüssel setzen
            dto.KeyValue = DataContainerHelper.EncodeKeys((bo.Artikel == null) ? new[] { String.Empty, String.Empty, "0" } : new[] { bo.Artikel, bo.Charge, bo.AuspraegungId.ToString() });

            // VersionStamp
            dto.VersionStamp = (bo.Timestamp != null) ? ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode() : ConverterTools.ByteArrayToString(new Byte[8]).Base64Encode();

            // Einzelfelder
            dto.Fill(KeyField1, bo.Artikel);
            // ArtikelShow mirrors Artikel for display. FillBoIntern never reads it back, so
            // changing it in the container has no effect on the business object.
            dto.Fill("ArtikelShow", bo.Artikel);
            // KeyField3 holds AuspraegungId and KeyField2 holds Charge; the constant numbers
            // follow the part order in KeyValue, not the order of these lines.
            dto.Fill(KeyField3, bo.AuspraegungId);
            dto.Fill(KeyField2, bo.Charge);
            // Dates are written as nullable DateTime values, and FillBoIntern reads them back with
            // ToNullableDateTime.
            dto.Fill("Verfallsdatum", bo.Verfallsdatum.ToNullableDateTime());
            dto.Fill("Langtext", bo.Langtext);
            // abaArtikelCharge is only written; FillBoIntern has no matching assignment, so it
            // makes a one-way trip.
            dto.Fill("abaArtikelCharge", bo.AbaArtikelCharge);
            // The status is stored as its enum value, which FillBoIntern reads back through
            // ToInt16 and a cast to FreigabeStatus. The Show field below carries the enum name as
            // text and is not read back.
            dto.Fill("abaFreigabeStatus", bo.abaFreigabeStatus);
            dto.Fill("abaFreigabeStatusShow", bo.abaFreigabeStatus.ToString());
            dto.Fill("AuspraegungText", bo.AuspraegungText);
            dto.Fill("Matchcode", bo.Matchcode);
            dto.Fill("Sonderfreigabe", bo.Sonderfreigabe);

            // Most USER_ keys map to bo properties with other names, for example USER_Sperrgrund
            // to Sperrgrund and USER_Fertigungsmenge to UserFertigungsmenge. SperrgrundKommentar
            // has no prefix. FillBoIntern reads the same keys, so a key renamed here must also be
            // renamed there.
            dto.Fill("USER_Sperrgrund", bo.Sperrgrund);
            dto.Fill("SperrgrundKommentar", bo.SperrgrundKommentar);
            dto.Fill("USER_ChargeExtern", bo.ChargeExtern);
            dto.Fill("USER_ChargeExternBemerkung", bo.ChargeExternBemerkung);
            dto.Fill("USER_ErstelltDatum", bo.ErstelltDatum.ToNullableDateTime());
            dto.Fill("USER_FaBelID", bo.FaBelId);
            dto.Fill("USER_Fertigungsmenge", bo.UserFertigungsmenge);
            dto.Fill("USER_Freigabedatum", bo.Freigabedatum.ToNullableDateTime());
            dto.Fill("USER_FreigegebenVon", bo.FreigegebenVon);
            // Looks up the user named in FreigegebenVon and stores its DescriptionValue. The
            // null-conditional yields null when GetItem returns null. Like ArtikelShow, this key
            // is display-only and is not read back.
            dto.Fill("FreigegebenVonSecurityDescription", man.MainDevice.Entities.USysSecurityUser.GetItem(bo.FreigegebenVon)?.DescriptionValue);
            dto.Fill("USER_MaschinenNr", bo.MaschinenNr);
            dto.Fill("USER_SchichtID", bo.SchichtID);
            dto.Fill("USER_Kostenstelle", bo.Kostenstelle);
            dto.Fill("USER_Kostentraeger", bo.Kostentraeger);

            // Custom fields are exchanged only when SupportsUserFields is true, and null entries
            // in the list are skipped.
            if (ChargeMainContainer.SupportsUserFields)
            {
                foreach (var item in bo.UserDefinedFields.Where(p => p != null))
                {
                    // Custom fields appear under the prefix ELBELORChargen_ followed by the field
                    // name. FillBoIntern uses the same prefix to find them again.
                    var key = "ELBELORChargen_" + item.Field;
                    // A value that ConversionHelper treats as null is written as a null field, so
                    // the key still exists in the container and FillBoIntern sets the field to
                    // DBNull.
                    if (ConversionHelper.IsNullValue(item.Value))
                        dto.Fill(key, null);
                    else
                    {
                        // A failed conversion is swallowed, so no key is written for that field
                        // and the loop continues with the next one.
                        try
                        {
                            switch (item.Type)
                            {
                                // YesNo values become bool here; FillBoIntern turns them back into
                                // -1 or 0.
                                case UserDefinedFieldTypEnum.YesNo:
                                    dto.Fill(key, item.Value.ToBoolean());
                                    break;
                                case UserDefinedFieldTypEnum.Date:
                                    dto.Fill(key, item.Value.ToNullableDateTime());
                                    break;
                                // Decimal values pass through unconverted. So does every type
                                // without its own case here, including Number and Time, which only
                                // FillBoIntern converts explicitly.
                                case UserDefinedFieldTypEnum.Decimal:
                                    dto.Fill(key, item.Value);
                                    break;
                                case UserDefinedFieldTypEnum.Text:
                                    dto.Fill(key, Conversion.ToString(item.Value, false));
                                    break;
                                default:
                                    dto.Fill(key, item.Value);
                                    break;
                            }
                        }
                        catch { }
                    }
                }
            }

            // The nullable flag is written as the text "-1" for true and "0" for false, or as null
            // when unset. FillBoIntern reads it back with GetNullableBool.
            if (bo.IstInaktiv.HasValue == false)
                dto.Fill("USER_IstInaktiv", null);
            else
                dto.Fill("USER_IstInaktiv", bo.IstInaktiv.Value ? "-1" : "0");

            // Children are filled before the hook runs, so the hook sees the complete container
            // including every child set.
            FillDataContainerChildren(man, dto, bo);

            // The hook name differs from the one in FillBoIntern, so each direction runs its own
            // hook.
            String sprocName = "belnetorChargeMainContainerProxyChargeToContainer";
            ApplicationStateInfo states = new ApplicationStateInfo();
            // The context gives the hook access to bo, dto and states. The last argument is false
            // here, as it is in FillBoIntern.
            GARRITIX.GarritixContextChargeMainContainerProxy context = new GARRITIX.GarritixContextChargeMainContainerProxy(bo, dto, states, false);
            man.ExecuteGARRITIX2(sprocName, context);

            // Any error recorded by the hook aborts the conversion with an ApplicationException
            // carrying the state summary and the hook name. The outer catch then logs and rethrows
            // it.
            if (states.NumberOfErrors > 0)
                throw new ApplicationException(states.GetDescriptionSummary() + " - GARRITIX " + sprocName);

            // States that are not errors only produce a warning, and the filled container is kept.
            if (states.Any())
                TraceLog.LogWarning(states.GetDescriptionSummary() + " - GARRITIX " + sprocName);
        }
        catch (Exception ex)
        {
            // Logs the message and stack trace. The bare throw then rethrows the same exception
            // with its original stack, so callers still receive the failure.
            TraceLog.LogError(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
            throw;
        }
    }

    /// <summary>
    /// Reverses FillDto in the same order: client infos into bo.Bag, key, stamp, single fields,
    /// custom fields, inactive flag, children, and last this direction's hook.
    /// </summary>
    private static void FillBoIntern(Renlarex.OfficeLine.Engine.Mandant man, belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge.ChargeMainContainer bo, ChargeMainDataContainer dto)
    {
        try
        {
            var p = bo.Bag;
            // Moves the client information from the container into bo.Bag before any field is
            // read.
            DataContainerHelper.ContainerToClientInfos(ref p, dto);

            // Schlüssel
            var keys = DataContainerHelper.DecodeKeys(dto.KeyValue);
            // A KeyValue that decodes to null or to fewer than three parts leaves the key
            // properties untouched. For the parts "A1", "C7", "3", Artikel becomes A1, Charge
            // becomes C7 and AuspraegungId becomes 3. A null VersionStamp below leaves
            // bo.Timestamp unchanged.
            if ((keys != null) && (keys.Length >= 3))
            {
                bo.Artikel = ConversionHelper.ToString(keys[0]);
                bo.Charge = ConversionHelper.ToString(keys[1]);
                bo.AuspraegungId = ConversionHelper.ToInt32(keys[2]);
            }

            // VersionStamp
            if (dto.VersionStamp != null) bo.Timestamp = ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());

            // Einzelfelder
            if (dto.ContainsField(KeyField1)) bo.Artikel = Conversion.ToString(dto[KeyField1], false);
            // Key fields present as plain fields override what KeyValue set, because they are
            // assigned afterwards. For example, a KeyValue with AuspraegungId 3 together with a
            // field AuspraegungID of 5 leaves 5.
            if (dto.ContainsField(KeyField3)) bo.AuspraegungId = dto[KeyField3].ToInt32();
            if (dto.ContainsField(KeyField2)) bo.Charge = Conversion.ToString(dto[KeyField2], false);
            // Unlike the key fields, the remaining fields are assigned without a ContainsField
            // check. A container that lacks one of them still overwrites the bo property with
            // whatever the indexer and conversion yield.
            bo.Verfallsdatum = dto["Verfallsdatum"].ToNullableDateTime();
            bo.Langtext = Conversion.ToString(dto["Langtext"], false);
            // The numeric status is cast to FreigabeStatus; the text copy in abaFreigabeStatusShow
            // is ignored here.
            bo.abaFreigabeStatus = (FreigabeStatus)dto["abaFreigabeStatus"].ToInt16();
            bo.AuspraegungText = Conversion.ToString(dto["AuspraegungText"], false);
            bo.Matchcode = Conversion.ToString(dto["Matchcode"], false);
            bo.Sonderfreigabe = Conversion.ToString(dto["Sonderfreigabe"], false);

            // Nullable getters are used for the numeric fields whose bo properties accept null:
            // Sperrgrund as Int16, FaBelId and SchichtID as Int32, and UserFertigungsmenge as
            // decimal.
            bo.Sperrgrund = dto.GetNullableInt16("USER_Sperrgrund");
            bo.SperrgrundKommentar = Conversion.ToString(dto["SperrgrundKommentar"], false);
            bo.ChargeExtern = Conversion.ToString(dto["USER_ChargeExtern"], false);
            bo.ChargeExternBemerkung = Conversion.ToString(dto["USER_ChargeExternBemerkung"], false);
            bo.ErstelltDatum = dto["USER_ErstelltDatum"].ToNullableDateTime();
            bo.FaBelId = dto.GetNullableInt32("USER_FaBelID");
            bo.UserFertigungsmenge = dto.GetNullableDecimal("USER_Fertigungsmenge");
            bo.Freigabedatum = dto["USER_Freigabedatum"].ToNullableDateTime();
            // Only the raw FreigegebenVon value comes back; the looked-up description written by
            // FillDto is not used.
            bo.FreigegebenVon = Conversion.ToString(dto["USER_FreigegebenVon"], false);
            bo.Kostenstelle = Conversion.ToString(dto["USER_Kostenstelle"], false);
            bo.Kostentraeger = Conversion.ToString(dto["USER_Kostentraeger"], false);
            bo.MaschinenNr = Conversion.ToString(dto["USER_MaschinenNr"], false);
            bo.SchichtID = dto.GetNullableInt32("USER_SchichtID");

            // Runs under the same SupportsUserFields switch and the same key prefix as the
            // custom-field block in FillDto.
            if (ChargeMainContainer.SupportsUserFields)
            {
                // Only the custom fields already defined on the business object are handled.
                // Container keys with the ELBELORChargen_ prefix but no matching field are ignored. A
                // field whose key is absent from the container keeps its current value.
                foreach (var item in bo.UserDefinedFields.Where(p => p != null))
                {
                    var key = "ELBELORChargen_" + item.Field;
                    if (dto.ContainsField(key))
                    {
                        // Both null values and values whose string form is empty clear the field
                        // to DBNull, so an empty text field is never stored as an empty string.
                        if (ConversionHelper.IsNullValue(dto[key]) || String.IsNullOrEmpty(Conversion.ToString(dto[key], false)))
                        {
                            item.Value = DBNull.Value; ;
                        }
                        else
                        {
                            // A failed conversion is swallowed, and the custom field keeps its
                            // previous value.
                            try
                            {
                                switch (item.Type)
                                {
                                    case UserDefinedFieldTypEnum.YesNo:
                                        // YesNo is stored as -1 for true and 0 for false, the same
                                        // encoding FillDto uses for USER_IstInaktiv.
                                        item.Value = dto[key].ToBoolean() ? -1 : 0;
                                        break;
                                    case UserDefinedFieldTypEnum.Date:
                                        // Das Datum "01.01.0001 00:00:00" kann nicht an der DB gespeichert.
                                        // Der Wert wird von SP per cbeType gesendet aber im SQL Server als "01.01.0001 00:00:00" gespeichert.
                                        if (dto[key].ToDateTime() == DateTime.MinValue)
                                            item.Value = DBNull.Value;
                                        else
                                            item.Value = dto[key].ToNullableDateTime();
                                        break;
                                    case UserDefinedFieldTypEnum.Decimal:
                                        // Decimal goes through ToDecimal here, whereas FillDto
                                        // passed the raw value through.
                                        item.Value = dto[key].ToDecimal();
                                        break;
                                    // Number and Time both become Int32. FillDto has no case for
                                    // them and writes them through its default branch.
                                    case UserDefinedFieldTypEnum.Number:
                                    case UserDefinedFieldTypEnum.Time:
                                        item.Value = dto[key].ToInt32();
                                        break;
                                    case UserDefinedFieldTypEnum.Text:
                                        // Text and every type without its own case end up stored
                                        // as strings.
                                        item.Value = Conversion.ToString(dto[key], false);
                                        break;
                                    default:
                                        item.Value = Conversion.ToString(dto[key], false);
                                        break;
                                }
                            }
                            catch { }
                        }
                    }
                }
            }

            // Reads the -1/0 text written by FillDto. Like the other single fields, it is read
            // without a ContainsField check.
            bo.IstInaktiv = dto.GetNullableBool("USER_IstInaktiv");

            // Children are replaced after the single fields and before the hook, so the hook sees
            // the rebuilt collections.
            FillFromDataContainerChildren(man, dto, bo);

            String sprocName = "belnetorChargeMainContainerProxyContainerToCharge";
            ApplicationStateInfo states = new ApplicationStateInfo();
            GARRITIX.GarritixContextChargeMainContainerProxy context = new GARRITIX.GarritixContextChargeMainContainerProxy(bo, dto, states, false);
            man.ExecuteGARRITIX2(sprocName, context);

            // When the hook reports errors, the method throws after bo has already received the
            // converted fields and children, so a caller reusing bo sees those changes.
            if (states.NumberOfErrors > 0)
            {
                throw new ApplicationException(states.GetDescriptionSummary() + " - GARRITIX " + sprocName);
            }

            if (states.Any())
                TraceLog.LogWarning(states.GetDescriptionSummary() + " - GARRITIX " + sprocName);
        }
        catch (Exception ex)
        {
            // Same logging and rethrow as in FillDto.
            TraceLog.LogError(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
            throw;
        }
    }

    /// <summary>
    /// For each of the fifteen sets, this takes the existing set from dto, clears it, adds one
    /// converted container per bo entry, and registers the set again under its child key. A null bo
    /// collection leaves its set empty.
    /// </summary>
    private static void FillDataContainerChildren(Renlarex.OfficeLine.Engine.Mandant man, ChargeMainDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge.ChargeMainContainer bo)
    {
        //------------Analysen------------
        DataContainerSet<ChargeAnalysenDataContainer> refAnalysen = dto.Analysen;
        // Clearing first means refilling an already used container replaces its entries instead of
        // appending to them.
        refAnalysen.Clear();
        bo.Analysen?.ForEach(p => refAnalysen.Add(ChargeAnalysenDataContainer.ToDataContainer(p)));
        // SetChild registers the refilled set under the same key the property getter reads.
        dto.SetChild(refAnalysen, "Analysen");

        //------------ReferenzenEk------------
        DataContainerSet<ChargeReferenzenEkVkDataContainer> refReferenzenEk = dto.ReferenzenEk;
        refReferenzenEk.Clear();
        bo.ReferenzenEk?.ForEach(p => refReferenzenEk.Add(ChargeReferenzenEkVkDataContainer.ToDataContainer(p)));
        // Uses the capitalised key ReferenzenEK, matching the property getter.
        dto.SetChild(refReferenzenEk, "ReferenzenEK");

        //------------ReferenzenVk------------
        DataContainerSet<ChargeReferenzenEkVkDataContainer> refReferenzenVk = dto.ReferenzenVk;
        refReferenzenVk.Clear();
        bo.ReferenzenVk?.ForEach(p => refReferenzenVk.Add(ChargeReferenzenEkVkDataContainer.ToDataContainer(p)));
        dto.SetChild(refReferenzenVk, "ReferenzenVK");

        //------------Kommissionierung------------
        DataContainerSet<ChargeKommissionierungDataContainer> refKommissionierung = dto.Kommissionierung;
        refKommissionierung.Clear();
        // Fills the set keyed Kommissionierung from the bo collection Kommissionierungen.
        bo.Kommissionierungen?.ForEach(p => refKommissionierung.Add(ChargeKommissionierungDataContainer.ToDataContainer(p)));
        dto.SetChild(refKommissionierung, "Kommissionierung");

        //------------Lagerbewegungen------------
        DataContainerSet<ChargeLagerbewegungenDataContainer> refLagerbewegungen = dto.Lagerbewegungen;
        refLagerbewegungen.Clear();
        bo.Lagerbewegungen?.ForEach(p => refLagerbewegungen.Add(ChargeLagerbewegungenDataContainer.ToDataContainer(p)));
        dto.SetChild(refLagerbewegungen, "Lagerbewegungen");

        //------------Seriennummern------------
        DataContainerSet<ChargeSeriennummernDataContainer> refSeriennummern = dto.Seriennummern;
        refSeriennummern.Clear();
        bo.Seriennummern?.ForEach(p => refSeriennummern.Add(ChargeSeriennummernDataContainer.ToDataContainer(p)));
        dto.SetChild(refSeriennummern, "Seriennummern");

        //------------Sperrgruende------------
        DataContainerSet<ChargeSperrgruendeDataContainer> refSperrgruende = dto.Sperrgruende;
        refSperrgruende.Clear();
        // Sperrgruende and Sonderfreigaben entries are converted with the Mandant; the other
        // children convert without it.
        bo.Sperrgruende?.ForEach(p => refSperrgruende.Add(ChargeSperrgruendeDataContainer.ToDataContainer(man, p)));
        dto.SetChild(refSperrgruende, "Sperrgruende");

        //------------Sonderfreigaben------------
        DataContainerSet<ChargeSonderfreigabenDataContainer> refSonderfreigaben = dto.Sonderfreigaben;
        refSonderfreigaben.Clear();
        bo.Sonderfreigaben?.ForEach(p => refSonderfreigaben.Add(ChargeSonderfreigabenDataContainer.ToDataContainer(man, p)));
        dto.SetChild(refSonderfreigaben, "Sonderfreigaben");

        //------------Versandeinheiten------------
        DataContainerSet<ChargeVersandeinheitenDataContainer> refVersandeinheiten = dto.Versandeinheiten;
        refVersandeinheiten.Clear();
        bo.Versandeinheiten?.ForEach(p => refVersandeinheiten.Add(ChargeVersandeinheitenDataContainer.ToDataContainer(p)));
        dto.SetChild(refVersandeinheiten, "Versandeinheiten");

        //------------WareneinsatzIn------------
        DataContainerSet<WareneinsatzInOutDataContainer> refWareneinsatzIn = dto.WareneinsatzIn;
        refWareneinsatzIn.Clear();
        bo.WareneinsatzIn?.ForEach(p => refWareneinsatzIn.Add(WareneinsatzInOutDataContainer.ToDataContainer(p)));
        dto.SetChild(refWareneinsatzIn, "WareneinsatzIn");

        // WareneinsatzOut uses the same converter as WareneinsatzIn but fills its own set under
        // its own key.
        DataContainerSet<WareneinsatzInOutDataContainer> refWareneinsatzOut = dto.WareneinsatzOut;
        refWareneinsatzOut.Clear();
        bo.WareneinsatzOut?.ForEach(p => refWareneinsatzOut.Add(WareneinsatzInOutDataContainer.ToDataContainer(p)));
        dto.SetChild(refWareneinsatzOut, "WareneinsatzOut");

        //------------SerienNrWareneinsatzIn------------
        DataContainerSet<ChargeSerienNrWareneinsatzInOutDataContainer> refSerienNrWareneinsatzIn = dto.SerienNrWareneinsatzIn;
        refSerienNrWareneinsatzIn.Clear();
        bo.SerienNrWareneinsatzIn?.ForEach(p => refSerienNrWareneinsatzIn.Add(ChargeSerienNrWareneinsatzInOutDataContainer.ToDataContainer(p)));
        dto.SetChild(refSerienNrWareneinsatzIn, "SerienNrWareneinsatzIn");

        //------------SerienNrWareneinsatzOut------------
        DataContainerSet<ChargeSerienNrWareneinsatzInOutDataContainer> refSerienNrWareneinsatzOut = dto.SerienNrWareneinsatzOut;
        refSerienNrWareneinsatzOut.Clear();
        bo.SerienNrWareneinsatzOut?.ForEach(p => refSerienNrWareneinsatzOut.Add(ChargeSerienNrWareneinsatzInOutDataContainer.ToDataContainer(p)));
        dto.SetChild(refSerienNrWareneinsatzOut, "SerienNrWareneinsatzOut");

        // Verpackungsvorschriften VOrder
        DataContainerSet<ChargeVerpackungVOrderDataContainer> refVerpackVOrder = dto.VerpackVOrder;
        refVerpackVOrder.Clear();
        bo.VerpackVOrder?.ForEach(p => refVerpackVOrder.Add(ChargeVerpackungVOrderDataContainer.ToDataContainer(p)));
        dto.SetChild(refVerpackVOrder, "VerpackVOrder");

        // Verpackungsstatistik VStatistik
        DataContainerSet<ChargeVerpackungVStatistikDataContainer> refVerpackVStatistik = dto.VerpackVStatistik;
        refVerpackVStatistik.Clear();
        bo.VerpackVStatistik?.ForEach(p => refVerpackVStatistik.Add(ChargeVerpackungVStatistikDataContainer.ToDataContainer(p)));
        // This is the last set; FillDto runs its hook after this method returns.
        dto.SetChild(refVerpackVStatistik, "VerpackVStatistik");
    }

    /// <summary>
    /// Replaces each bo child collection with the entries of the matching dto set, converting each
    /// entry through its own FromDataContainer(man). The bo collections are cleared before the null
    /// check, so a null dto set leaves the bo collection empty rather than unchanged.
    /// </summary>
    private static void FillFromDataContainerChildren(Renlarex.OfficeLine.Engine.Mandant man, ChargeMainDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge.ChargeMainContainer bo)
    {
        // ------------Analysen------------
        {
            var bos = bo.Analysen;
            // bos is used without a null check, so the business object must provide every
            // collection. Clear runs even when the dto set is null.
            bos.Clear();
            if (dto.Analysen != null)
                foreach (var item in dto.Analysen)
                {
                    // Each entry builds a new child business object; existing bo children are
                    // neither reused nor matched by key.
                    var bosub = item.FromDataContainer(man);
                    bos.Add(bosub);
                }
        }

        // ------------ReferenzenEk------------
        {
            var bos = bo.ReferenzenEk;
            bos.Clear();
            if (dto.ReferenzenEk != null)
                foreach (var item in dto.ReferenzenEk)
                {
                    var bosub = item.FromDataContainer(man);
                    bos.Add(bosub);
                }
        }

        // ------------ReferenzenVk------------
        {
            var bos = bo.ReferenzenVk;
            bos.Clear();
            if (dto.ReferenzenVk != null)
                foreach (var item in dto.ReferenzenVk)
                {
                    var bosub = item.FromDataContainer(man);
                    bos.Add(bosub);
                }
        }

        // ------------Kommissionierung------------
        {
            // The bo side is named Kommissionierungen and the dto side Kommissionierung.
            var bos = bo.Kommissionierungen;
            bos.Clear();
            if (dto.Kommissionierung != null)
                foreach (var item in dto.Kommissionierung)
                {
                    var bosub = item.FromDataContainer(man);
                    bos.Add(bosub);
                }
        }

        // ------------Lagerbewegungen------------
        {
            var bos = bo.Lagerbewegungen;
            bos.Clear();
            if (dto.Lagerbewegungen != null)
                foreach (var item in dto.Lagerbewegungen)
                {
                    var bosub = item.FromDataContainer(man);
                    bos.Add(bosub);
                }
        }

        // ------------Seriennummern------------
        {
            var bos = bo.Seriennummern;
            bos.Clear();
            if (dto.Seriennummern != null)
                foreach (var item in dto.Seriennummern)
                {
                    var bosub = item.FromDataContainer(man);
                    bos.Add(bosub);
                }
        }

        // ------------Sperrgruende------------
        {
            var bos = bo.Sperrgruende;
            bos.Clear();
            if (dto.Sperrgruende != null)
                foreach (var item in dto.Sperrgruende)
                {
                    var bosub = item.FromDataContainer(man);
                    bos.Add(bosub);
                }
        }

        // ------------Sonderfreigaben------------
        {
            var bos = bo.Sonderfreigaben;
            bos.Clear();
            if (dto.Sonderfreigaben != null)
                foreach (var item in dto.Sonderfreigaben)
                {
                    var bosub = item.FromDataContainer(man);
                    bos.Add(bosub);
                }
        }

        // ------------Versandeinheiten------------
        {
            var bos = bo.Versandeinheiten;
            bos.Clear();
            if (dto.Versandeinheiten != null)
                foreach (var item in dto.Versandeinheiten)
                {
                    var bosub = item.FromDataContainer(man);
                    bos.Add(bosub);
                }
        }

        // ------------WareneinsatzIn------------
        {
            // WareneinsatzIn and WareneinsatzOut entries share a container type but fill separate
            // bo collections.
            var bos = bo.WareneinsatzIn;
            bos.Clear();
            if (dto.WareneinsatzIn != null)
                foreach (var item in dto.WareneinsatzIn)
                {
                    var bosub = item.FromDataContainer(man);
                    bos.Add(bosub);
                }
        }

        // ------------WareneinsatzOut------------
        {
            var bos = bo.WareneinsatzOut;
            bos.Clear();
            if (dto.WareneinsatzOut != null)
                foreach (var item in dto.WareneinsatzOut)
                {
                    var bosub = item.FromDataContainer(man);
                    bos.Add(bosub);
                }
        }

        // ------------SerienNrWareneinsatzIn------------
        {
            var bos = bo.SerienNrWareneinsatzIn;
            bos.Clear();
            if (dto.SerienNrWareneinsatzIn != null)
                foreach (var item in dto.SerienNrWareneinsatzIn)
                {
                    var bosub = item.FromDataContainer(man);
                    bos.Add(bosub);
                }
        }

        // ------------SerienNrWareneinsatzOut------------
        {
            var bos = bo.SerienNrWareneinsatzOut;
            bos.Clear();
            if (dto.SerienNrWareneinsatzOut != null)
                foreach (var item in dto.SerienNrWareneinsatzOut)
                {
                    var bosub = item.FromDataContainer(man);
                    bos.Add(bosub);
                }
        }

        // Verpackungsvorschriften VOrder
        {
            var bos = bo.VerpackVOrder;
            bos.Clear();
            if (dto.VerpackVOrder != null)
                foreach (var item in dto.VerpackVOrder)
                {
                    var bosub = item.FromDataContainer(man);
                    bos.Add(bosub);
                }
        }

        // Verpackungsstatistik VStatistik
        {
            // This is the last collection; FillBoIntern runs its hook after this method returns.
            var bos = bo.VerpackVStatistik;
            bos.Clear();
            if (dto.VerpackVStatistik != null)
                foreach (var item in dto.VerpackVStatistik)
                {
                    var bosub = item.FromDataContainer(man);
                    bos.Add(bosub);
                }
        }
    }

    #endregion
}
