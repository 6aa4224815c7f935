/*
 * Converts a ChargeReferenzenEkVkItem to a DataContainer and back, so the item can be carried
 * across the real-time data layer. The outbound path, through ToDataContainer or either
 * FillDataContainer, runs through FillDto. FillDto copies client information from the item's bag,
 * encodes BelId and BelPosId into KeyValue, stores the timestamp as VersionStamp and writes each
 * property as a named field. The inbound path, through FromDataContainer or FillBo, runs through
 * FillBoIntern, which reverses these steps and sets only the properties whose fields are present.
 * Both paths log any exception with its stack trace and rethrow it.
 */
using Renlarex.Core.Data;
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using Renlarex.OfficeLine.Data;
using belnetor.Sage100.Integration.Logging;
using System.Diagnostics;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.Faults;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataContainers.Charge;

/// <summary>
/// ChargeReferenzenEkVkDataContainer bildet die Transportklasse für die BO-Klasse ChargeReferenzenEkVkItem ab. Sie
/// beinhaltet ToDataContainer bzw. FromDataContainer, mit der das BO nach
/// DTO und retour überführt werden kann.
/// </summary>
public class ChargeReferenzenEkVkDataContainer : DataContainer
{
    #region Variablen/Konstanten

    #region KeyFields

    /// <summary>
    /// FillDto writes these field names and FillBoIntern reads them back, so renaming one breaks
    /// the round trip with containers that already exist.
    /// </summary>
    internal const string KeyField1 = "BelID";
    internal const string KeyField2 = "BelPosID";
    internal const string KeyField3 = "";

    #endregion

    #endregion

    #region Konstruktoren

    /// <summary>
    /// Erstellt eine neue Instanz der <see cref="ChargeReferenzenEkVkDataContainer"/>
    /// </summary>
    public ChargeReferenzenEkVkDataContainer() { }

    /// <summary>
    /// Erstellt eine neue <see cref="ChargeReferenzenEkVkDataContainer"/> anhand einer bestehenden
    /// <see cref="Renlarex.Core.Data.DataContainer"/>.
    /// </summary>
    public ChargeReferenzenEkVkDataContainer(DataContainer dc) : base(dc) { }

    #endregion

    /// <summary>
    /// Creates an empty container and fills it from the item, which is the same as calling
    /// FillDataContainer on a new instance.
    /// </summary>
    public static ChargeReferenzenEkVkDataContainer ToDataContainer(ChargeReferenzenEkVkItem item)
    {
        ChargeReferenzenEkVkDataContainer dataContainer = new ChargeReferenzenEkVkDataContainer();
        dataContainer.FillDataContainer(item);
        return dataContainer;
    }

    public void FillDataContainer(ChargeReferenzenEkVkItem bo)
    {
        FillDto(this, bo);
    }

    public static void FillDataContainer(ChargeReferenzenEkVkDataContainer dto, ChargeReferenzenEkVkItem bo)
    {
        FillDto(dto, bo);
    }

    /// <summary>
    /// Builds a fresh item from this container; the Mandant is only passed on to
    /// FillFromDataContainerChildren.
    /// </summary>
    public ChargeReferenzenEkVkItem FromDataContainer(Mandant man)
    {
        ChargeReferenzenEkVkItem item = new ChargeReferenzenEkVkItem();
        FillBoIntern(man, item, this);
        return item;
    }

    /// <summary>
    /// Unlike FromDataContainer, this writes into an existing item, so properties whose fields are
    /// missing from the container keep their current values.
    /// </summary>
    public static void FillBo(Mandant man, ChargeReferenzenEkVkItem bo, ChargeReferenzenEkVkDataContainer dto)
    {
        FillBoIntern(man, bo, dto);
    }

    #region Befüll-Routinen/Statische Methoden

    private static void FillDto(ChargeReferenzenEkVkDataContainer dto, ChargeReferenzenEkVkItem bo)
    {
        try
        {
            ParameterBag origin = bo.Bag;
            belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.ClientInfosToContainer(ref origin, dto);

            // Key order matters: BelId is encoded first and BelPosId second, matching indices 0
            // and 1 that FillBoIntern reads after decoding.
            dto.KeyValue = belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.EncodeKeys(bo.BelId.ToString(), bo.BelPosId.ToString());

            // When the item has no timestamp, an eight-byte array of zeros is encoded instead, so
            // the container still gets a version stamp.
            dto.VersionStamp = bo.Timestamp != null ? ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode() : ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();

            dto.Fill(KeyField1, bo.BelId);
            dto.Fill(KeyField2, bo.BelPosId);
            dto.Fill("A0Empfaenger", bo.A0Empfaenger);
            dto.Fill("A0Matchcode", bo.A0Matchcode);
            dto.Fill("Belegart", bo.Belegart);
            // The date is stored as a nullable DateTime, so a missing date is passed on as null
            // rather than as a default date.
            dto.Fill("Belegdatum", Conversion.ToNullableDateTime(bo.Belegdatum, false));
            dto.Fill("Belegjahr", bo.Belegjahr);
            dto.Fill("Belegnummer", bo.Belegnummer);
            dto.Fill("BelegnummerFormatiert", bo.BelegnummerFormatiert);
            dto.Fill("MengeBasis", bo.MengeBasis);
            dto.Fill("MengeCharge", bo.MengeCharge);
            dto.Fill("MengeBasisEinheit", bo.MengeBasisEinheit);
            dto.Fill("MengeBasisNks", bo.MengeBasisNks);

            FillDataContainerChildren(dto, bo);
        }
        catch (Exception exc)
        {
            TraceLog.LogError(exc.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + exc.StackTrace);
            // The bare throw keeps the original stack trace after the error has been logged.
            throw;
        }
    }

    private static void FillBoIntern(Mandant man, ChargeReferenzenEkVkItem bo, ChargeReferenzenEkVkDataContainer dto)
    {
        try
        {
            ParameterBag origin = bo.Bag;
            belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.ContainerToClientInfos(ref origin, dto);

            // If decoding yields null, the keys already on the item stay as they are; otherwise
            // the first two entries become BelId and BelPosId.
            var decodedKeys = belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.DecodeKeys(dto.KeyValue);

            if (decodedKeys != null)
            {
                bo.BelId = ConversionHelper.ToInt32(decodedKeys[0]);
                bo.BelPosId = ConversionHelper.ToInt32(decodedKeys[1]);
            }

            // With no version stamp in the container, the item keeps whatever timestamp it already
            // had.
            if (dto.VersionStamp != null)
                bo.Timestamp = ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());

            // The explicit key fields are applied after the decoded KeyValue, so they win when
            // both are present. For example, a KeyValue encoding 10 and 2 together with a BelID
            // field of 11 gives BelId 11.
            if (dto.ContainsField(KeyField1)) bo.BelId = Conversion.ToInt32(dto[KeyField1]);
            if (dto.ContainsField(KeyField2)) bo.BelPosId = Conversion.ToInt32(dto[KeyField2]);
            if (dto.ContainsField("A0Empfaenger")) bo.A0Empfaenger = Conversion.ToString(dto["A0Empfaenger"], false);
            if (dto.ContainsField("A0Matchcode")) bo.A0Matchcode = Conversion.ToString(dto["A0Matchcode"], false);
            if (dto.ContainsField("Belegart")) bo.Belegart = Conversion.ToString(dto["Belegart"], false);
            if (dto.ContainsField("Belegdatum")) bo.Belegdatum = Conversion.ToNullableDateTime(dto["Belegdatum"], false);
            // Belegjahr and MengeBasisNks are narrowed to Int16 here.
            if (dto.ContainsField("Belegjahr")) bo.Belegjahr = Conversion.ToInt16(dto["Belegjahr"]);
            if (dto.ContainsField("Belegnummer")) bo.Belegnummer = Conversion.ToString(dto["Belegnummer"], false);
            if (dto.ContainsField("BelegnummerFormatiert")) bo.BelegnummerFormatiert = Conversion.ToString(dto["BelegnummerFormatiert"], false);
            if (dto.ContainsField("MengeBasis")) bo.MengeBasis = Conversion.ToDecimal(dto["MengeBasis"], false);
            if (dto.ContainsField("MengeCharge")) bo.MengeCharge = Conversion.ToDecimal(dto["MengeCharge"], false);
            if (dto.ContainsField("MengeBasisEinheit")) bo.MengeBasisEinheit = Conversion.ToString(dto["MengeBasisEinheit"], false);
            if (dto.ContainsField("MengeBasisNks")) bo.MengeBasisNks = Conversion.ToInt16(dto["MengeBasisNks"]);

            // Runs last, after the keys, the timestamp and all scalar properties have been set on
            // the item.
            FillFromDataContainerChildren(man, dto, bo);
        }
        catch (Exception exc)
        {
            TraceLog.LogError(exc.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + exc.StackTrace);
            throw;
        }
    }

    /// <summary>
    /// Called at the end of FillDto, after all keys and scalar fields are in the container.
    /// </summary>
    private static void FillDataContainerChildren(ChargeReferenzenEkVkDataContainer dto, ChargeReferenzenEkVkItem bo)
    {

    }

    /// <summary>
    /// Called at the end of FillBoIntern with the same Mandant that was passed to FromDataContainer
    /// or FillBo.
    /// </summary>
    private static void FillFromDataContainerChildren(Mandant man, ChargeReferenzenEkVkDataContainer dto, ChargeReferenzenEkVkItem bo)
    {

    }

    #endregion
}
