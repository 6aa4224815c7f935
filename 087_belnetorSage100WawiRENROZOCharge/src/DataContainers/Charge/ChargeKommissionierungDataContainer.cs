/*
 * Converts a ChargeKommissionierungItem entity to and from a serializable DataContainer keyed by
 * row number, so the entity's values travel as named container fields. ToDataContainer and both
 * FillDataContainer overloads all lead to FillDto. FillDto copies client infos out of the item's
 * parameter bag, encodes the row number as the container key, stores the timestamp as a version
 * stamp and then writes each field. FromDataContainer and FillBo lead to FillBoIntern, which works
 * the other way: it reads the key and timestamp first, then every field the container actually
 * holds. Both directions log any exception and rethrow it.
 */
using System;

using Renlarex.Core.Data;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataContainers.Charge
{
    [Serializable]
    public class ChargeKommissionierungDataContainer : DataContainer
    {
        /// <summary>
        /// Name of the one key part as a container field. FillDto writes it and FillBoIntern reads
        /// it after the encoded key, so a field under this name overrides the key value.
        /// </summary>
        internal const string KeyField1 = "RowNumber";
        internal const string KeyField2 = "";
        internal const string KeyField3 = "";


        #region Constructor

        /// <summary>
        /// Initializes a new instance of the ChargeKommissionierungDataContainer class.
        /// </summary>
        public ChargeKommissionierungDataContainer()
        {
        }

        /// <summary>
        /// Initializes a new instance of the ChargeKommissionierungDataContainer class.
        /// </summary>
        /// <param name="dc">IDataContainer.</param>
        public ChargeKommissionierungDataContainer(DataContainer dc)
            : base(dc)
        {
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Builds a new container from an item; the result carries the key, version stamp, client
        /// infos and every field FillDto writes.
        /// </summary>
        public static ChargeKommissionierungDataContainer ToDataContainer(Entities.Charge.ChargeKommissionierungItem item)
        {
             ChargeKommissionierungDataContainer dto = new ChargeKommissionierungDataContainer();

            dto.FillDataContainer(item);
            
            return dto;
        }


        /// <summary>
        /// Fills this instance in place; this code leaves untouched any field on it that FillDto
        /// does not write.
        /// </summary>
        public void FillDataContainer(Entities.Charge.ChargeKommissionierungItem bo)
        {
           FillDto(this,bo);
        }

        public static  void FillDataContainer (ChargeKommissionierungDataContainer dto, Entities.Charge.ChargeKommissionierungItem bo)
        {
            FillDto(dto,bo);
        }

        /// <summary>
        /// Creates a new item and fills it from this container; man is handed on only to the
        /// children step.
        /// </summary>
        public Entities.Charge.ChargeKommissionierungItem  FromDataContainer (Renlarex.OfficeLine.Engine.Mandant man)
        {
            Entities.Charge.ChargeKommissionierungItem bo = new Entities.Charge.ChargeKommissionierungItem();
            FillBoIntern(man, bo, this);
            return bo;
        }

        /// <summary>
        /// Fills an existing item, so any property whose field is absent from the container keeps
        /// its current value.
        /// </summary>
        public static void FillBo(Renlarex.OfficeLine.Engine.Mandant man, Entities.Charge.ChargeKommissionierungItem bo, ChargeKommissionierungDataContainer dto)
        {
            FillBoIntern(man, bo, dto);
        }
        #endregion

        #region Private Methods

        private static void FillDto(ChargeKommissionierungDataContainer dto, Entities.Charge.ChargeKommissionierungItem bo)
        {
            // Steps run in this order: client infos; KeyValue built from the string form of
            // RowNumber (row 42 encodes {"42"}); VersionStamp as the Base64 of the timestamp
            // string, using eight zero bytes when the item has no timestamp so VersionStamp is
            // always set; then the plain fields.
            try
            {
                // ParameterBag
                Renlarex.OfficeLine.Shared.ParameterBag bag = bo.Bag;
                // The helper gets a local copy of the bag reference by ref. Changes to the bag's
                // contents reach bo.Bag, but a replaced reference does not.
                belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.ClientInfosToContainer(ref bag, dto);

                // Key          
                dto.KeyValue = belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.EncodeKeys(
                                                                                new string[] { 
                                                                        bo.RowNumber.ToString() 
                                                                                }
                                                                                );
                // TimeStamp
                dto.VersionStamp = bo.Timestamp != null ? belnetor.Sage100.RealTimeData.Helper.ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode() : 
                        belnetor.Sage100.RealTimeData.Helper.ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();

                // Fill DTO
                dto.Fill(KeyField1, bo.RowNumber);
                dto.Fill("A0Empfaenger", bo.A0Empfaenger);
                dto.Fill("A0Matchcode", bo.A0Matchcode);
                // Belegdatum is stored as a nullable DateTime, and FillBoIntern converts it back
                // the same way.
                dto.Fill("Belegdatum", Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToNullableDateTime(bo.Belegdatum));
                // FillBoIntern reads Belegjahr and MengeBasisNks back as Int16 and both quantities
                // as decimal, so the stored values must fit those types on the return trip.
                dto.Fill("Belegjahr", bo.Belegjahr);
                dto.Fill("MengeBasis", bo.MengeBasis);
                dto.Fill("MengeCharge", bo.MengeCharge);
                dto.Fill("MengeBasisEinheit", bo.MengeBasisEinheit);
                dto.Fill("MengeBasisNks", bo.MengeBasisNks);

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

        private static void FillBoIntern (Renlarex.OfficeLine.Engine.Mandant man, Entities.Charge.ChargeKommissionierungItem bo, ChargeKommissionierungDataContainer dto)
        {
            try
            {
            // ParameterBag
                Renlarex.OfficeLine.Shared.ParameterBag bag = bo.Bag;
                // Client infos are restored into the item's bag before any field is read.
                belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.ContainerToClientInfos(ref bag, dto);
                //  Key
                string[] array = belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.DecodeKeys(dto.KeyValue);
                // RowNumber is set from the first decoded key part only when decoding returns an
                // array. After that, a non-null VersionStamp is Base64-decoded back into the
                // timestamp bytes.
                if (array != null)
                {
                    bo.RowNumber = ConversionHelper.ToInt32(array[0]);
                }
                // TimeStamp
                if (dto.VersionStamp != null)
                    bo.Timestamp = belnetor.Sage100.RealTimeData.Helper.ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());

                // Fields are applied after the key, so they take precedence: a key that decodes to
                // {"5"} together with a RowNumber field of 7 leaves RowNumber at 7. Each field is
                // copied only when the container has it.
                if (dto.ContainsField(KeyField1))
                    bo.RowNumber = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToInt32(dto[KeyField1]);
                if (dto.ContainsField("A0Empfaenger"))
                    bo.A0Empfaenger = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToString(dto["A0Empfaenger"]);
                if (dto.ContainsField("A0Matchcode"))
                    bo.A0Matchcode = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToString(dto["A0Matchcode"]);
                if (dto.ContainsField("Belegdatum"))
                    bo.Belegdatum = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToNullableDateTime(dto["Belegdatum"]);
                if (dto.ContainsField("Belegjahr"))
                    bo.Belegjahr = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToInt16(dto["Belegjahr"]);
                if (dto.ContainsField("MengeBasis"))
                    bo.MengeBasis = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToDecimal(dto["MengeBasis"]);
                if (dto.ContainsField("MengeCharge"))
                    bo.MengeCharge = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToDecimal(dto["MengeCharge"]);
                if (dto.ContainsField("MengeBasisEinheit"))
                    bo.MengeBasisEinheit = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToString(dto["MengeBasisEinheit"]);
                if (dto.ContainsField("MengeBasisNks"))
                    bo.MengeBasisNks = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToInt16(dto["MengeBasisNks"]);
                FillFromDataContainerChildren(man, dto, bo);


            }
            catch (Exception ex)
            {
                belnetor.Sage100.Integration.Logging.TraceLog.LogError(ex.Message + " " + System.Environment.NewLine + "StackTrace:" + System.Environment.NewLine + ex.StackTrace);
                throw;
            }
        }

        private static void FillDataContainerChildren(ChargeKommissionierungDataContainer dto, Entities.Charge.ChargeKommissionierungItem bo)
        {
        }

        private static void FillFromDataContainerChildren(Renlarex.OfficeLine.Engine.Mandant man, ChargeKommissionierungDataContainer dto, Entities.Charge.ChargeKommissionierungItem bo)
        {
        }

        #endregion
    }
}
