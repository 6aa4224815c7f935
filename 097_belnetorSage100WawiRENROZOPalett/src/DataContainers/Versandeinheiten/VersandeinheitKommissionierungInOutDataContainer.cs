/*
 * Converts between a VersandeinheitKommissionierungInOutItem, a stock movement tied to a shipping
 * unit with article, quantity and direction data, and the generic DataContainer. The public
 * converters all lead into FillDto or FillBoIntern. FillDto encodes RecordId alone as the key,
 * Base64-encodes the timestamp and writes each field by name; FillBoIntern reverses this, setting
 * RecordId first from the key and then again from the RecordId field. Exceptions in either
 * direction are logged with their stack trace and rethrown.
 */
using System;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.BwAuftragEngine;
using Renlarex.OfficeLine.BwKundeEngine;
using Renlarex.OfficeLine.BwListenpreisEngine;
using Renlarex.OfficeLine.BwLoginangabeEngine;
using Renlarex.OfficeLine.BwMhdEngine;
using Renlarex.OfficeLine.BwRabattEngine;
using Renlarex.OfficeLine.BwStammdatenEngine;
using Renlarex.OfficeLine.BwSystemEngine;
using Renlarex.OfficeLine.BwVariablenEngine;
using Renlarex.OfficeLine.BwVersionEngine;
using Renlarex.OfficeLine.BwViewEngine;
using Renlarex.OfficeLine.Data.Access;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.ArtikelEngine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.ProduktionEngine;
using Renlarex.OfficeLine.Wawi.Sendlisteengine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.OfficeLine.Wawi.VersandEngine;
using Renlarex.OfficeLine.Wawi.VersionEngine;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers.Versandeinheiten
{
        /// <summary>
        /// Datencontainer für Kommissionierung In Lagerbewegungen
        /// </summary>       
    public class VersandeinheitKommissionierungInOutDataContainer : DataContainer
    {
        #region Field-Constants
        /// <summary>
        /// RecordId is both the only key part and the name of a plain field, and FillBoIntern reads
        /// it from both places; KeyField2 and KeyField3 are not referenced in this class.
        /// </summary>
        internal const string KeyField1 = "RecordId";
        internal const string KeyField2 = "";
        internal const string KeyField3 = "";
        #endregion Field-Constants

        #region Konstruktoren

        /// <summary>
        /// Konstruktor für neuen, leeren <see cref="VersandeinheitKommissionierungInOutDataContainer" />.
        /// </summary>
        public VersandeinheitKommissionierungInOutDataContainer()
            : base()
        {
        }

        /// <summary>
        /// Konstruktor für neuen <see cref="VersandeinheitKommissionierungInOutDataContainer" />, initialisiert mit Übergabecontainer.
        /// </summary>
        /// <param name="dc">Datencontainer zur Initialisierung</param>
        public VersandeinheitKommissionierungInOutDataContainer(DataContainer dc)
            : base(dc)
        {
        }

        #endregion Konstruktoren

        #region Daten-Behandlung

        /// <summary>
        /// Konvertiert ein <see cref="VersandeinheitKommissionierungInOutItem" /> in einen neuen <see cref="VersandeinheitKommissionierungInOutDataContainer" />
        /// </summary>
        /// <param name="item">Das zu konvertierende <see cref="VersandeinheitKommissionierungInOutItem" />.</param>
        /// <returns>Neuen <see cref="VersandeinheitKommissionierungInOutDataContainer" />.</returns>
        public static VersandeinheitKommissionierungInOutDataContainer ToDataContainer(VersandeinheitKommissionierungInOutItem item)
        {
            // Creates a new container and fills it via FillDto, so the result holds the
            // single-part key, the VersionStamp and all fields written there.
            VersandeinheitKommissionierungInOutDataContainer result = new VersandeinheitKommissionierungInOutDataContainer();
            result.FillDataContainer(item);
            return result;
        }

        /// <summary>
        /// Konvertiert ein <see cref="VersandeinheitKommissionierungInOutItem" /> in einen <see cref="VersandeinheitKommissionierungInOutDataContainer" />
        /// </summary>
        /// <param name="bo">Zu konvertierenden <see cref="VersandeinheitKommissionierungInOutItem" /></param>
        public void FillDataContainer(VersandeinheitKommissionierungInOutItem bo)
        {
            FillDto(this, bo);
        }


        /// <summary>
        /// Konvertiert ein <see cref="VersandeinheitKommissionierungInOutItem" /> in einen <see cref="VersandeinheitKommissionierungInOutDataContainer" />
        /// </summary>
        /// <param name="bo">Zu konvertierenden <see cref="VersandeinheitKommissionierungInOutItem" /></param>
        public static void FillDataContainer(VersandeinheitKommissionierungInOutDataContainer dto, VersandeinheitKommissionierungInOutItem bo)
        {
            // Static overload for a container the caller already holds; it reaches the same
            // FillDto as the instance form.
            FillDto(dto, bo);
        }

        /// <summary>
        /// Konvertiert diesen <see cref="VersandeinheitKommissionierungInOutDataContainer" /> und alle verschachtelten Objekten in ein <see cref="VersandeinheitKommissionierungInOutItem" />.
        /// </summary>
        public VersandeinheitKommissionierungInOutItem FromDataContainer(Mandant man)
        {
            VersandeinheitKommissionierungInOutItem result = new VersandeinheitKommissionierungInOutItem();
            FillBoIntern(man, result, this);
            return result;
        }

        /// <summary>
        /// Konvertiert diesen <see cref="VersandeinheitKommissionierungInOutDataContainer" /> und alle verschachtelten Objekten in ein <see cref="VersandeinheitKommissionierungInOutItem" />.
        /// </summary>
        public static void FillBo(Mandant man, VersandeinheitKommissionierungInOutItem bo, VersandeinheitKommissionierungInOutDataContainer dto)
        {
            FillBoIntern(man, bo, dto);
        }

        /// <summary>
        /// Befüllt diesen <see cref="VersandeinheitKommissionierungInOutDataContainer" /> mit allen Daten des uebergebenen <see cref="VersandeinheitKommissionierungInOutItem" />
        /// </summary>
        private static void FillDto(VersandeinheitKommissionierungInOutDataContainer dto, VersandeinheitKommissionierungInOutItem bo)
        {
            try
            {
                // A property cannot be passed by ref, so the bag goes through a local; bo.Bag is
                // not updated if the helper assigns a different reference to the variable.
                ParameterBag bag = bo.Bag;
                DataContainerHelper.ClientInfosToContainer(ref bag, dto);

                // The key has one part and no zero special case: RecordId 42 encodes as ["42"] and
                // RecordId 0 as ["0"].
                dto.KeyValue = DataContainerHelper.EncodeKeys(new string[]
                               {
									bo.RecordId.ToString()
                               });

                // A null Timestamp is encoded as eight zero bytes, so a VersionStamp is written in
                // both cases and reading it back yields a zero array rather than null.
                dto.VersionStamp = bo.Timestamp != null
                    ? ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode()
                    : ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();

                // RecordId is written here as well as into the key, and FillBoIntern lets this
                // field override the key value; both carry the same number when the container was
                // filled by this method.
                dto.Fill(KeyField1, bo.RecordId);
				dto.Fill("IstKommissionierungIn", bo.IstKommissionierungIn);
				// Datum is written here and read back in FillBoIntern.
				dto.Fill("Datum", bo.Datum);
				dto.Fill("Versandeinheit", bo.Versandeinheit);
				dto.Fill("Belegjahr", bo.Belegjahr);
				// The container names StID and AuspraegungID differ in case from the item
				// properties StId and AuspraegungId; FillBoIntern uses the same container
				// spellings, so changing only one side breaks the round trip.
				dto.Fill("StID", bo.StId);
				dto.Fill("VersandeinheitFormatiert", bo.VersandeinheitFormatiert);
				dto.Fill("Artikelnummer", bo.Artikelnummer);
				dto.Fill("AuspraegungID", bo.AuspraegungId);
				dto.Fill("Bezeichnung1", bo.Bezeichnung1);
				dto.Fill("Bezeichnung2", bo.Bezeichnung2);
				// Menge goes in as the item's value and comes back through ToDecimal in
				// FillBoIntern.
				dto.Fill("Menge", bo.Menge);
				dto.Fill("Mengeneinheit", bo.Mengeneinheit);

                FillDataContainerChildren(dto, bo);
            }
            catch (Exception e)
            {
                // Logs message and stack trace, then rethrows unchanged; a failure part way
                // through leaves dto holding the fields already written.
                TraceLog.Logger.Error(e.Message + " " + Environment.NewLine
                                                      + "StackTrace:" + Environment.NewLine
                                                      + e.StackTrace);
                throw;
            }
        }

        /// <summary>
        /// Befüllt das <see cref="VersandeinheitKommissionierungInOutItem" /> mit allen Daten des uebergebenen <see cref="VersandeinheitKommissionierungInOutDataContainer" />
        /// </summary>
        private static void FillBoIntern(Mandant man, VersandeinheitKommissionierungInOutItem bo, VersandeinheitKommissionierungInOutDataContainer dto)
        {
            try
            {
                ParameterBag bag = bo.Bag;
                // Client infos travel the other way here, from the container into the item's bag,
                // again through a local because of the ref parameter.
                DataContainerHelper.ContainerToClientInfos(ref bag, dto);

                string[] keys = DataContainerHelper.DecodeKeys(dto.KeyValue);
                // Only a null decode result is guarded; a non-null array needs at least one
                // element, since keys[0] on an empty array throws IndexOutOfRangeException, which
                // the catch below logs and rethrows.
                if (keys != null)
                {
					bo.RecordId = keys[0].ToInt32();
                }
                // A null VersionStamp leaves bo.Timestamp unchanged; otherwise the Base64 text
                // becomes the byte array again.
                if (dto.VersionStamp != null) bo.Timestamp = ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());

                // This overwrites the RecordId taken from the key, so the field decides: key ["7"]
                // with field value 9 gives RecordId 9.
                bo.RecordId = dto[KeyField1].ToInt32();
				bo.IstKommissionierungIn = dto["IstKommissionierungIn"].ToBoolean();
				bo.Datum = dto["Datum"].ToDateTime();
				// Versandeinheit is read as Int64 and Belegjahr as Int16, the same types the
				// child-pallet container uses when decoding its key.
				bo.Versandeinheit = dto["Versandeinheit"].ToInt64();
				bo.Belegjahr = dto["Belegjahr"].ToInt16();
				bo.StId = dto["StID"].ToInt32();
				bo.VersandeinheitFormatiert = dto["VersandeinheitFormatiert"].ToString(false);
				bo.Artikelnummer = dto["Artikelnummer"].ToString(false);
				bo.AuspraegungId = dto["AuspraegungID"].ToInt32();
				bo.Bezeichnung1 = dto["Bezeichnung1"].ToString(false);
				bo.Bezeichnung2 = dto["Bezeichnung2"].ToString(false);
				bo.Menge = dto["Menge"].ToDecimal();
				bo.Mengeneinheit = dto["Mengeneinheit"].ToString(false);
				

                FillFromDataContainerChildren(man, dto, bo);
            }
            catch (Exception e)
            {
                TraceLog.Logger.Error(e.Message + " " + Environment.NewLine
                                                    + "StackTrace:" + Environment.NewLine
                                                      + e.StackTrace);
                throw;
            }
        }

        /// <summary>
        /// Befüllt diesen <see cref="VersandeinheitKommissionierungInOutDataContainer" /> mit allen Daten der in Listen zusammengefassten Child-Objekten
        /// </summary>
        private static void FillDataContainerChildren(VersandeinheitKommissionierungInOutDataContainer dto, VersandeinheitKommissionierungInOutItem bo)
        {

        }

        /// <summary>
        /// Befüllt das <see cref="VersandeinheitKommissionierungInOutItem" /> mit allen Daten der in Listen zusammengefassten Child-Datencontainern
        /// </summary>
        private static void FillFromDataContainerChildren(Mandant man, VersandeinheitKommissionierungInOutDataContainer dto, VersandeinheitKommissionierungInOutItem bo)
        {

        }


        #endregion Daten-Behandlung
    }
}
