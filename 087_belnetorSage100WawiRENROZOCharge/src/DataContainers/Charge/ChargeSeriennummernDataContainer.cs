/*
 * Converts a ChargeSeriennummernItem entity to and from a serializable DataContainer whose key has
 * two parts: a feedback id and a serial number. ToDataContainer and both FillDataContainer
 * overloads lead to FillDto, which writes client infos, the two-part key, a version stamp and the
 * serial-number fields. FromDataContainer and FillBo lead to FillBoIntern, which restores client
 * infos, key and timestamp, then copies each field the container holds. Both directions log any
 * exception and rethrow it.
 */
using System;

using Renlarex.Core.Data;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataContainers.Charge
{
    /// <summary>
    /// This DataContainer afford some methods to transfer data from Backoffice to RealTimeData and vice versa.
    /// </summary>
    [Serializable]    
    public class ChargeSeriennummernDataContainer : DataContainer
    {
        /// <summary>
        /// First key part, written from RueckmeldungId and read back as Int32.
        /// </summary>
        internal const string KeyField1 = "RueckmeldungID";
        /// <summary>
        /// Second key part, holding the serial number as a string.
        /// </summary>
        internal const string KeyField2 = "Seriennummer";
        internal const string KeyField3 = "";


        #region Constructor

        /// <summary>
        /// Initializes a new instance of the ChargeSeriennummernDataContainer class.
        /// </summary>
        public ChargeSeriennummernDataContainer()
        {
        }

        /// <summary>
        /// Initializes a new instance of the ChargeSeriennummernDataContainer class.
        /// </summary>
        /// <param name="dc">IDataContainer.</param>
        public ChargeSeriennummernDataContainer(DataContainer dc)
            : base(dc)
        {
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Builds a new container from an item; the result carries the two-part key, version stamp,
        /// client infos and the fields.
        /// </summary>
        public static ChargeSeriennummernDataContainer ToDataContainer(Entities.Charge.ChargeSeriennummernItem item)
        {
            ChargeSeriennummernDataContainer dto = new ChargeSeriennummernDataContainer();

            dto.FillDataContainer(item);
            
            return dto;
        }


        public void FillDataContainer(Entities.Charge.ChargeSeriennummernItem bo)
        {
           FillDto(this,bo);
        }

        public static  void FillDataContainer (ChargeSeriennummernDataContainer dto, Entities.Charge.ChargeSeriennummernItem bo)
        {
            FillDto(dto,bo);
        }

        /// <summary>
        /// Creates a new item and fills it from this container; man is handed on only to the
        /// children step.
        /// </summary>
        public Entities.Charge.ChargeSeriennummernItem  FromDataContainer (Renlarex.OfficeLine.Engine.Mandant man)
        {
            Entities.Charge.ChargeSeriennummernItem bo = new Entities.Charge.ChargeSeriennummernItem();
            FillBoIntern(man, bo, this);
            return bo;
        }

        /// <summary>
        /// Fills an existing item, so properties whose fields are absent from the container keep
        /// their current values.
        /// </summary>
        public static void FillBo(Renlarex.OfficeLine.Engine.Mandant man, Entities.Charge.ChargeSeriennummernItem bo, ChargeSeriennummernDataContainer dto)
        {
            FillBoIntern(man, bo, dto);
        }
        #endregion

        #region Private Methods

        private static void FillDto(ChargeSeriennummernDataContainer dto, Entities.Charge.ChargeSeriennummernItem bo)
        {
            // The key array is chosen by cases. An id of 0 with a null serial encodes {"0", ""}.
            // Any other pair encodes {id, serial} as it stands, so an id of 12 with a null serial
            // gives {"12", null}. After the key comes VersionStamp, using eight zero bytes when
            // the timestamp is null, then the fields.
            try
            {
                // ParameterBag
                Renlarex.OfficeLine.Shared.ParameterBag bag = bo.Bag;
                belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.ClientInfosToContainer(ref bag, dto);

                // Key          
                dto.KeyValue = belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.EncodeKeys(
                                                                                (bo.RueckmeldungId == 0) && (bo.Seriennummer == null) 
                                                                                ? new string[] { "0", string.Empty }
                                                                                : new string[] { 
                                                                        bo.RueckmeldungId.ToString(),
                                                                        bo.Seriennummer
                                                                                }
                                                                                );
                // TimeStamp
                dto.VersionStamp = bo.Timestamp != null ? belnetor.Sage100.RealTimeData.Helper.ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode() : 
                        belnetor.Sage100.RealTimeData.Helper.ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();

                // Fill DTO
                dto.Fill(KeyField1, bo.RueckmeldungId);
                // The serial number is also written as a plain field, and on read that field
                // overrides the second decoded key part.
                dto.Fill(KeyField2, bo.Seriennummer); 
                dto.Fill("BelID", bo.FaBelId);
                dto.Fill("Datum", Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToNullableDateTime(bo.Datum));
                // A null abaFreigabeStatus is stored as 0, so after a round trip through
                // FillBoIntern the item's status reads 0 instead of null.
                dto.Fill("FreigabeStatus", bo.abaFreigabeStatus ?? 0);
                dto.Fill("Bemerkungen", bo.Bemerkungen);

                FillDataContainerChildren(dto, bo);

            }
            catch (Exception ex)
            {
                // Logs the message and stack trace, then rethrows with throw; so the caller still
                // gets the original exception and its stack.
                belnetor.Sage100.Integration.Logging.TraceLog.LogError(ex.Message + " " + System.Environment.NewLine + "StackTrace:" + System.Environment.NewLine + ex.StackTrace);
                throw;
            }
        }

        private static void FillBoIntern (Renlarex.OfficeLine.Engine.Mandant man, Entities.Charge.ChargeSeriennummernItem bo, ChargeSeriennummernDataContainer dto)
        {
            try
            {
            // ParameterBag
                Renlarex.OfficeLine.Shared.ParameterBag bag = bo.Bag;
                // Client infos are restored into the item's bag before the key or any field is
                // read.
                belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.ContainerToClientInfos(ref bag, dto);
                //  Key
                string[] array = belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.DecodeKeys(dto.KeyValue);
                // Reads both key parts, so the decoded array needs at least two elements. A
                // shorter array throws, and the catch below logs and rethrows it. After that, a
                // non-null VersionStamp is Base64-decoded into the timestamp bytes.
                if (array != null)
                {
                    bo.RueckmeldungId = ConversionHelper.ToInt32(array[0]);
                    bo.Seriennummer = ConversionHelper.ToString(array[1]);
                }
                // TimeStamp
                if (dto.VersionStamp != null)
                    bo.Timestamp = belnetor.Sage100.RealTimeData.Helper.ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());

                // Fields are applied after the key, so they take precedence over the decoded
                // parts. Each field is copied only when the container has it.
                if (dto.ContainsField(KeyField1))
                    bo.RueckmeldungId = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToInt32(dto[KeyField1]);
                if (dto.ContainsField(KeyField2))
                    bo.Seriennummer = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToString(dto[KeyField2]);
                if (dto.ContainsField("BelID"))
                    bo.FaBelId = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToInt32(dto["BelID"]);
                if (dto.ContainsField("Datum"))
                    bo.Datum = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToNullableDateTime(dto["Datum"]);
                if (dto.ContainsField("FreigabeStatus"))
                    bo.abaFreigabeStatus = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToInt16(dto["FreigabeStatus"]);
                if (dto.ContainsField("Bemerkungen"))
                    bo.Bemerkungen = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToString(dto["Bemerkungen"]);

                FillFromDataContainerChildren(man, dto, bo);


            }
            catch (Exception ex)
            {
                belnetor.Sage100.Integration.Logging.TraceLog.LogError(ex.Message + " " + System.Environment.NewLine + "StackTrace:" + System.Environment.NewLine + ex.StackTrace);
                throw;
            }
        }

        private static void FillDataContainerChildren(ChargeSeriennummernDataContainer dto, Entities.Charge.ChargeSeriennummernItem bo)
        {
        }

        private static void FillFromDataContainerChildren(Renlarex.OfficeLine.Engine.Mandant man, ChargeSeriennummernDataContainer dto, Entities.Charge.ChargeSeriennummernItem bo)
        {
        }

        #endregion
    }
}
