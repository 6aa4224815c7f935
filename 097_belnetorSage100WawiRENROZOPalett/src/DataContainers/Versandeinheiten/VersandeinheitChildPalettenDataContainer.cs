/*
 * Converts between a VersandeinheitChildPalettenItem and the generic DataContainer in both
 * directions. ToDataContainer and both FillDataContainer overloads lead into FillDto, which copies
 * client infos from the item's bag, encodes Versandeinheit and Belegjahr as the container key,
 * Base64-encodes the timestamp as VersionStamp and writes the remaining fields by name.
 * FromDataContainer and FillBo lead into FillBoIntern, which reverses each step and takes
 * Versandeinheit and Belegjahr from the encoded key rather than from the named fields. Both
 * directions log any exception with its stack trace and rethrow it.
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
        /// Datencontainer für ChildPaletten
        /// </summary>       
    public class VersandeinheitChildPalettenDataContainer : DataContainer
    {
        #region Field-Constants
        /// <summary>
        /// Field names under which FillDto also writes Versandeinheit and Belegjahr as plain
        /// values; FillBoIntern does not read these fields back and restores both values from
        /// KeyValue instead.
        /// </summary>
        internal const string KeyField1 = "Versandeinheit";
        internal const string KeyField2 = "Belegjahr";
        internal const string KeyField3 = "";
        #endregion Field-Constants

        #region Konstruktoren

        /// <summary>
        /// Konstruktor für neuen, leeren <see cref="VersandeinheitChildPalettenDataContainer" />.
        /// </summary>
        public VersandeinheitChildPalettenDataContainer()
            : base()
        {
        }

        /// <summary>
        /// Konstruktor für neuen <see cref="VersandeinheitChildPalettenDataContainer" />, initialisiert mit Übergabecontainer.
        /// </summary>
        /// <param name="dc">Datencontainer zur Initialisierung</param>
        public VersandeinheitChildPalettenDataContainer(DataContainer dc)
            : base(dc)
        {
        }

        #endregion Konstruktoren

        #region Daten-Behandlung

        /// <summary>
        /// Konvertiert ein <see cref="VersandeinheitChildPalettenItem" /> in einen neuen <see cref="VersandeinheitChildPalettenDataContainer" />
        /// </summary>
        /// <param name="item">Das zu konvertierende <see cref="VersandeinheitChildPalettenItem" />.</param>
        /// <returns>Neuen <see cref="VersandeinheitChildPalettenDataContainer" />.</returns>
        public static VersandeinheitChildPalettenDataContainer ToDataContainer(VersandeinheitChildPalettenItem item)
        {
            // Builds a fresh container and fills it through the instance FillDataContainer, which
            // calls FillDto, so the result carries the key, the VersionStamp and every field
            // FillDto writes.
            VersandeinheitChildPalettenDataContainer result = new VersandeinheitChildPalettenDataContainer();
            result.FillDataContainer(item);
            return result;
        }

        /// <summary>
        /// Konvertiert ein <see cref="VersandeinheitChildPalettenItem" /> in einen <see cref="VersandeinheitChildPalettenDataContainer" />
        /// </summary>
        /// <param name="bo">Zu konvertierenden <see cref="VersandeinheitChildPalettenItem" /></param>
        public void FillDataContainer(VersandeinheitChildPalettenItem bo)
        {
            FillDto(this, bo);
        }


        /// <summary>
        /// Konvertiert ein <see cref="VersandeinheitChildPalettenItem" /> in einen <see cref="VersandeinheitChildPalettenDataContainer" />
        /// </summary>
        /// <param name="bo">Zu konvertierenden <see cref="VersandeinheitChildPalettenItem" /></param>
        public static void FillDataContainer(VersandeinheitChildPalettenDataContainer dto, VersandeinheitChildPalettenItem bo)
        {
            // Static form of the instance overload, for filling a container the caller already
            // holds; both reach the same FillDto.
            FillDto(dto, bo);
        }

        /// <summary>
        /// Konvertiert diesen <see cref="VersandeinheitChildPalettenDataContainer" /> und alle verschachtelten Objekten in ein <see cref="VersandeinheitChildPalettenItem" />.
        /// </summary>
        public VersandeinheitChildPalettenItem FromDataContainer(Mandant man)
        {
            VersandeinheitChildPalettenItem result = new VersandeinheitChildPalettenItem();
            // Starts from a new item, so if the key does not decode into at least two parts,
            // Versandeinheit and Belegjahr keep whatever the new item's constructor gave them.
            FillBoIntern(man, result, this);
            return result;
        }

        /// <summary>
        /// Konvertiert diesen <see cref="VersandeinheitChildPalettenDataContainer" /> und alle verschachtelten Objekten in ein <see cref="VersandeinheitChildPalettenItem" />.
        /// </summary>
        public static void FillBo(Mandant man, VersandeinheitChildPalettenItem bo, VersandeinheitChildPalettenDataContainer dto)
        {
            FillBoIntern(man, bo, dto);
        }

        /// <summary>
        /// Befüllt diesen <see cref="VersandeinheitChildPalettenDataContainer" /> mit allen Daten des uebergebenen <see cref="VersandeinheitChildPalettenItem" />
        /// </summary>
        private static void FillDto(VersandeinheitChildPalettenDataContainer dto, VersandeinheitChildPalettenItem bo)
        {
            try
            {
                // The bag is copied to a local because a property cannot be passed by ref; if
                // ClientInfosToContainer assigns a different bag to the variable, bo.Bag still
                // holds the old reference.
                ParameterBag bag = bo.Bag;
                DataContainerHelper.ClientInfosToContainer(ref bag, dto);

                // A zero Versandeinheit encodes as ["0","0"] whatever Belegjahr holds, so such a
                // key decodes back to Belegjahr 0; otherwise Versandeinheit 1234 with Belegjahr 24
                // encodes as ["1234","24"], the order FillBoIntern expects.
                dto.KeyValue = DataContainerHelper.EncodeKeys(bo.Versandeinheit == 0 ? new string[]
                               {
									"0",
									"0"
                               } : new string[]
                               {
									bo.Versandeinheit.ToString(), 
									bo.Belegjahr.ToString()
                               });

                // The timestamp bytes become a string and then Base64 text; a null Timestamp is
                // encoded as an eight-byte zero array, so a VersionStamp is written in both cases
                // and reading it back yields eight zero bytes rather than null.
                dto.VersionStamp = bo.Timestamp != null
                    ? ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode()
                    : ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();

                dto.Fill(KeyField1, bo.Versandeinheit);
				dto.Fill(KeyField2, bo.Belegjahr);
				// These field names must match the strings FillBoIntern reads, since each value is
				// stored and fetched only by that name.
				dto.Fill("VersandeinheitFormatiert", bo.VersandeinheitFormatiert);
				dto.Fill("PalIdFormatiert", bo.PalIdFormatiert);
				// Converted with ToNullableDateTime here and again in FillBoIntern, so the stored
				// and the restored value have the same nullable type.
				dto.Fill("Herstellungsdatum", bo.Herstellungsdatum.ToNullableDateTime());
				dto.Fill("ProdAuftragNr", bo.ProdAuftragNr);

                FillDataContainerChildren(dto, bo);
            }
            catch (Exception e)
            {
                // Logs message and stack trace, then rethrows with throw; so the caller gets the
                // original exception and stack; fields already written before the failure stay in
                // dto.
                TraceLog.Logger.Error(e.Message + " " + Environment.NewLine
                                                      + "StackTrace:" + Environment.NewLine
                                                      + e.StackTrace);
                throw;
            }
        }

        /// <summary>
        /// Befüllt das <see cref="VersandeinheitChildPalettenItem" /> mit allen Daten des uebergebenen <see cref="VersandeinheitChildPalettenDataContainer" />
        /// </summary>
        private static void FillBoIntern(Mandant man, VersandeinheitChildPalettenItem bo, VersandeinheitChildPalettenDataContainer dto)
        {
            try
            {
                ParameterBag bag = bo.Bag;
                // Same local-copy pattern as in FillDto, but the client infos now flow from the
                // container into the item's bag.
                DataContainerHelper.ContainerToClientInfos(ref bag, dto);

                string[] keys = DataContainerHelper.DecodeKeys(dto.KeyValue);
                // Key parts are applied only when at least two decode; keys[0] becomes the Int64
                // Versandeinheit and keys[1] the Int16 Belegjahr, so ["1234","24"] gives 1234 and
                // 24, while a missing or shorter key leaves both untouched.
                if (keys != null && keys.Length >= 2)
                {
                    bo.Versandeinheit = keys[0].ToInt64();
                    bo.Belegjahr = keys[1].ToInt16();
                }
                // A null VersionStamp leaves bo.Timestamp as it was; otherwise the Base64 text is
                // decoded and turned back into the byte array FillDto encoded.
                if (dto.VersionStamp != null) bo.Timestamp = ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());

                bo.VersandeinheitFormatiert = dto["VersandeinheitFormatiert"].ToString(false);
				bo.PalIdFormatiert = dto["PalIdFormatiert"].ToString(false);
				bo.Herstellungsdatum = dto["Herstellungsdatum"].ToNullableDateTime();
				// ProdAuftragNr is read with GetNullableInt32, unlike the string and date fields
				// above, which go through the indexer.
				bo.ProdAuftragNr = dto.GetNullableInt32("ProdAuftragNr");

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
        /// Befüllt diesen <see cref="VersandeinheitChildPalettenDataContainer" /> mit allen Daten der in Listen zusammengefassten Child-Objekten
        /// </summary>
        private static void FillDataContainerChildren(VersandeinheitChildPalettenDataContainer dto, VersandeinheitChildPalettenItem bo)
        {

        }

        /// <summary>
        /// Befüllt das <see cref="VersandeinheitChildPalettenItem" /> mit allen Daten der in Listen zusammengefassten Child-Datencontainern
        /// </summary>
        private static void FillFromDataContainerChildren(Mandant man, VersandeinheitChildPalettenDataContainer dto, VersandeinheitChildPalettenItem bo)
        {

        }


        #endregion Daten-Behandlung
    }
}
