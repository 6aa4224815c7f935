/*
 * Converts a ChargeLagerbewegungenItem entity to and from a serializable DataContainer keyed by
 * BuchungsID. ToDataContainer and both FillDataContainer overloads lead to FillDto, which copies
 * client infos from the item's parameter bag, encodes the booking id as the container key, stores
 * the timestamp as a version stamp and writes the movement fields. FromDataContainer and FillBo
 * lead to FillBoIntern. It restores client infos, key and timestamp first, then copies each field
 * the container holds onto the item. Both directions log any exception and rethrow it.
 */
using System;

using Renlarex.Core.Data;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataContainers.Charge
{
    [Serializable]
    public class ChargeLagerbewegungenDataContainer : DataContainer
    {
        /// <summary>
        /// Name of the one key part as a container field. FillBoIntern reads it after the decoded
        /// key, so a field under this name takes precedence over the encoded key.
        /// </summary>
        internal const string KeyField1 = "BuchungsID";
        internal const string KeyField2 = "";
        internal const string KeyField3 = "";


        #region Constructor

        /// <summary>
        /// Initializes a new instance of the ChargeLagerbewegungenDataContainer class.
        /// </summary>
        public ChargeLagerbewegungenDataContainer()
        {
        }

        /// <summary>
        /// Initializes a new instance of the ChargeLagerbewegungenDataContainer class.
        /// </summary>
        /// <param name="dc">IDataContainer.</param>
        public ChargeLagerbewegungenDataContainer(DataContainer dc)
            : base(dc)
        {
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// Builds a new container from an item; the result carries the key, version stamp, client
        /// infos and every field FillDto writes.
        /// </summary>
        public static ChargeLagerbewegungenDataContainer ToDataContainer(Entities.Charge.ChargeLagerbewegungenItem item)
        {
             ChargeLagerbewegungenDataContainer dto = new ChargeLagerbewegungenDataContainer();

            dto.FillDataContainer(item);
            
            return dto;
        }


        /// <summary>
        /// Fills this instance in place; this code leaves untouched any field on it that FillDto
        /// does not write.
        /// </summary>
        public void FillDataContainer(Entities.Charge.ChargeLagerbewegungenItem bo)
        {
           FillDto(this,bo);
        }

        public static  void FillDataContainer (ChargeLagerbewegungenDataContainer dto, Entities.Charge.ChargeLagerbewegungenItem bo)
        {
            FillDto(dto,bo);
        }

        /// <summary>
        /// Creates a new item and fills it from this container; man is handed on only to the
        /// children step.
        /// </summary>
        public Entities.Charge.ChargeLagerbewegungenItem  FromDataContainer (Renlarex.OfficeLine.Engine.Mandant man)
        {
            Entities.Charge.ChargeLagerbewegungenItem bo = new Entities.Charge.ChargeLagerbewegungenItem();
            FillBoIntern(man, bo, this);
            return bo;
        }

        /// <summary>
        /// Fills an existing item, so properties whose fields are absent from the container keep
        /// their current values.
        /// </summary>
        public static void FillBo(Renlarex.OfficeLine.Engine.Mandant man, Entities.Charge.ChargeLagerbewegungenItem bo, ChargeLagerbewegungenDataContainer dto)
        {
            FillBoIntern(man, bo, dto);
        }
        #endregion

        #region Private Methods

        private static void FillDto(ChargeLagerbewegungenDataContainer dto, Entities.Charge.ChargeLagerbewegungenItem bo)
        {
            // Steps run in this order: client infos; KeyValue from the string form of BuchungsID
            // (id 1001 encodes {"1001"}); VersionStamp as the Base64 of the timestamp string,
            // using eight zero bytes when the item has no timestamp so VersionStamp is always set;
            // then the movement fields.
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
                                                                        bo.BuchungsID.ToString() 
                                                                                }
                                                                                );
                // TimeStamp
                dto.VersionStamp = bo.Timestamp != null ? belnetor.Sage100.RealTimeData.Helper.ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode() : 
                        belnetor.Sage100.RealTimeData.Helper.ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();

                // Fill DTO
                dto.Fill(KeyField1, bo.BuchungsID);
                // The container field is named JobID while the item property is Job; FillBoIntern
                // uses the same pairing and reads the value back as Int32.
                dto.Fill("JobID", bo.Job); 
                dto.Fill("LagerjobText", bo.LagerjobText); 
                dto.Fill("Bewegungsart", bo.Bewegungsart); 
                dto.Fill("BewegungsartBezeichnung", bo.BewegungsartBezeichnung);
                // Bewegungsdatum is stored as a nullable DateTime and converted back the same way
                // on read.
                dto.Fill("Bewegungsdatum", Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToNullableDateTime(bo.Bewegungsdatum)); 
                dto.Fill("HerkunftsLagerplatz", bo.HerkunftsLagerplatz);
                dto.Fill("ZielLagerplatz", bo.ZielLagerplatz);
                dto.Fill("MengeCharge", bo.MengeCharge); 
                dto.Fill("MengeLagerEinheit", bo.MengeLagerEinheit); 
                // FillBoIntern reads MengeLagerNks and Intern back as Int16 and MengeCharge as
                // decimal, so the stored values must fit those types on the return trip.
                dto.Fill("MengeLagerNks", bo.MengeLagerNks); 
                dto.Fill("Intern", bo.Intern); 
                dto.Fill("InternText", bo.InternText);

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

        private static void FillBoIntern (Renlarex.OfficeLine.Engine.Mandant man, Entities.Charge.ChargeLagerbewegungenItem bo, ChargeLagerbewegungenDataContainer dto)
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
                // BuchungsID is set from the first decoded key part only when decoding returns an
                // array. After that, a non-null VersionStamp is Base64-decoded back into the
                // timestamp bytes.
                if (array != null)
                {
                bo.BuchungsID = ConversionHelper.ToInt32(array[0]);
                }
                // TimeStamp
                if (dto.VersionStamp != null)
                    bo.Timestamp = belnetor.Sage100.RealTimeData.Helper.ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());

                // Fields are applied after the key, so they take precedence: a key that decodes to
                // {"3"} together with a BuchungsID field of 9 leaves BuchungsID at 9. Each field
                // is copied only when the container has it, so an absent field leaves the item's
                // value as it was.
                if (dto.ContainsField(KeyField1))
                    bo.BuchungsID = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToInt32(dto[KeyField1]);
                // The value stored under JobID goes to the Job property, matching the name pairing
                // used in FillDto.
                if (dto.ContainsField("JobID"))
                    bo.Job = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToInt32(dto["JobID"]);
                if (dto.ContainsField("LagerjobText"))
                    bo.LagerjobText = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToString(dto["LagerjobText"]);
                if (dto.ContainsField("Bewegungsart"))
                    bo.Bewegungsart = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToString(dto["Bewegungsart"]);
                if (dto.ContainsField("BewegungsartBezeichnung"))
                    bo.BewegungsartBezeichnung = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToString(dto["BewegungsartBezeichnung"]);
                if (dto.ContainsField("HerkunftsLagerplatz"))
                    bo.HerkunftsLagerplatz = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToString(dto["HerkunftsLagerplatz"]);
                if (dto.ContainsField("ZielLagerplatz"))
                    bo.ZielLagerplatz = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToString(dto["ZielLagerplatz"]);
                if (dto.ContainsField("Bewegungsdatum"))
                    bo.Bewegungsdatum = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToNullableDateTime(dto["Bewegungsdatum"]);
                if (dto.ContainsField("MengeCharge"))
                    bo.MengeCharge = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToDecimal(dto["MengeCharge"]);
                if (dto.ContainsField("MengeLagerEinheit"))
                    bo.MengeLagerEinheit = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToString(dto["MengeLagerEinheit"]);
                if (dto.ContainsField("MengeLagerNks"))
                    bo.MengeLagerNks = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToInt16(dto["MengeLagerNks"]);
                if (dto.ContainsField("Intern"))
                    bo.Intern = Renlarex.Shared.RealTimeData.Common.Utilities.Conversion.ToInt16(dto["Intern"]);

                FillFromDataContainerChildren(man, dto, bo);


            }
            catch (Exception ex)
            {
                // Logs the message and stack trace, then rethrows, so a failed conversion still
                // reaches the caller.
                belnetor.Sage100.Integration.Logging.TraceLog.LogError(ex.Message + " " + System.Environment.NewLine + "StackTrace:" + System.Environment.NewLine + ex.StackTrace);
                throw;
            }
        }

        private static void FillDataContainerChildren(ChargeLagerbewegungenDataContainer dto, Entities.Charge.ChargeLagerbewegungenItem bo)
        {
        }

        private static void FillFromDataContainerChildren(Renlarex.OfficeLine.Engine.Mandant man, ChargeLagerbewegungenDataContainer dto, Entities.Charge.ChargeLagerbewegungenItem bo)
        {
        }

        #endregion
    }
}
