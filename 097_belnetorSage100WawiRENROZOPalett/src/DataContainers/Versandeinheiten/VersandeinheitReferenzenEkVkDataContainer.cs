/*
 * Copies a document-position reference entity into a generic key/value data container and builds
 * one back from it. ToDataContainer and both FillDataContainer overloads all end in FillDto, while
 * FromDataContainer and FillBo end in FillBoIntern. Each direction handles the same data in the
 * same order: first the entity's Bag client infos, then the composite key made of BelId and
 * BelPosId, then the version stamp, then the named fields. Any exception is logged with its stack
 * trace and rethrown. The child hooks have empty bodies, so no nested data is carried.
 */
namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers.Versandeinheiten
{
    using System;
    using Renlarex.OfficeLine.Engine;
    using Renlarex.OfficeLine.Shared;
    using Renlarex.OfficeLine.Wawi.Tools;
    using Renlarex.Core.Data;
    using Renlarex.Core.Tools;
    using Renlarex.OfficeLine.Wawi.Tools.Helper;
    using Renlarex.Shared.RealTimeData.Common.Utilities;

    
    public class VersandeinheitReferenzenEkVkDataContainer : DataContainer
	{
		#region Definitions
	    /// <summary>
	    /// These names are the container entries for BelId and BelPosId, used by both FillDto and
	    /// FillBoIntern, so a rename changes the stored field name in both directions at once.
	    /// </summary>
	    internal const string KeyField1 = "BelID";
        internal const string KeyField2 = "BelPosID";
        internal const string KeyField3 = "";
	
		#endregion

        #region Constructors

        /// <summary>
        /// Gives ToDataContainer an empty container to fill.
        /// </summary>
        public VersandeinheitReferenzenEkVkDataContainer() {

		}

        /// <summary>
        /// Wraps a container received in its generic form, so it can then be turned into an entity
        /// through FromDataContainer.
        /// </summary>
        public VersandeinheitReferenzenEkVkDataContainer(DataContainer dc) : base(dc)
		{
		}

    
        #endregion

		#region Methods

        public static VersandeinheitReferenzenEkVkDataContainer ToDataContainer(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitReferenzenEkVkItem item)
		{
            var dto = new VersandeinheitReferenzenEkVkDataContainer();
            dto.FillDataContainer(item);
            return dto;
		}
		
        public void FillDataContainer(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitReferenzenEkVkItem bo)
		{
			FillDto(this, bo);
		}
		
		public static void FillDataContainer(VersandeinheitReferenzenEkVkDataContainer dto,
                                             belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitReferenzenEkVkItem bo)
		{
			FillDto(dto, bo);
		}

		/// <summary>
		/// Returns a fresh entity. The Mandant is only handed on to FillFromDataContainerChildren.
		/// </summary>
		public belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitReferenzenEkVkItem FromDataContainer(Mandant man)
		{
            var bo = new belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitReferenzenEkVkItem();
			FillBoIntern(man, bo, this);
			return bo;
		}
				
		public static void FillBo(Renlarex.OfficeLine.Engine.Mandant man, 
                                  belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitReferenzenEkVkItem bo, 
                                  VersandeinheitReferenzenEkVkDataContainer dto)
		{
			FillBoIntern(man, bo, dto);
		}
		
        static void FillDto(VersandeinheitReferenzenEkVkDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitReferenzenEkVkItem bo)
		{
			try {
                var mDetailsInt = bo.Bag;
                belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.ClientInfosToContainer(ref mDetailsInt, dto);
			
				// The key parts are encoded in a fixed order, and FillBoIntern reads them back by
				// position. For example, BelId 15 and BelPosId 3 give the parts "15" and "3",
				// which must stay in that order.
				dto.KeyValue = belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.EncodeKeys(new [] { bo.BelId.ToString(), bo.BelPosId.ToString() });
				// A missing timestamp is replaced by an eight-byte zero array, so VersionStamp is
				// set in every case.
				dto.VersionStamp = bo.Timestamp != null ? belnetor.Sage100.RealTimeData.Helper.ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode() : belnetor.Sage100.RealTimeData.Helper.ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();

				dto.Fill("IstEinkauf", bo.IstEinkauf);
				dto.Fill(KeyField1, bo.BelId);
				dto.Fill(KeyField2, bo.BelPosId);

                dto.Fill("A0Empfaenger", bo.A0Empfaenger);
                dto.Fill("A0Matchcode", bo.A0Matchcode);
                dto.Fill("Belegart", bo.Belegart);
                // Belegdatum is stored as a nullable DateTime, the same form FillBoIntern reads
                // back.
                dto.Fill("Belegdatum", bo.Belegdatum.ToNullableDateTime());
                dto.Fill("Belegjahr", bo.Belegjahr);
                dto.Fill("Belegnummer", bo.Belegnummer);
                dto.Fill("BelegnummerFormatiert", bo.BelegnummerFormatiert);
                dto.Fill("Position", bo.Position);

                // This hook has an empty body, so nothing beyond the fields above is written.
                FillDataContainerChildren(dto, bo);

			} catch (Exception ex) {
				// Using a bare throw after logging keeps the original stack trace for the caller.
				belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper.TraceLog.Logger.Error(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
				throw;
			}
		}
		
		static void FillBoIntern(Mandant man, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitReferenzenEkVkItem bo, VersandeinheitReferenzenEkVkDataContainer dto)
		{
			try {
				ParameterBag mDetails = bo.Bag;
                belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.ContainerToClientInfos(ref mDetails, dto);
				
				// When the key cannot be decoded to an array, the key step is skipped and the IDs
				// come only from the named fields below.
				string[] keys = belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.DecodeKeys(dto.KeyValue);
				if (keys != null)
				{
					bo.BelId = ConversionHelper.ToInt32(keys[0]);
					bo.BelPosId = ConversionHelper.ToInt32(keys[1]);
				}

				if (dto.VersionStamp != null)  bo.Timestamp = belnetor.Sage100.RealTimeData.Helper.ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());

				bo.IstEinkauf = ConversionHelper.ToBoolean(dto["IstEinkauf"]);
				// Both IDs are read again from their named fields after the key has been decoded,
				// so the field values override the ones taken from KeyValue.
				bo.BelId = dto[KeyField1].ToInt32();
				bo.BelPosId = dto[KeyField2].ToInt32();
                bo.A0Empfaenger = dto["A0Empfaenger"].ToString();
                bo.A0Matchcode = dto["A0Matchcode"].ToString();
                // Belegdatum is read back from the nullable DateTime stored in the container.
                bo.Belegart = dto["Belegart"].ToString();
                bo.Belegdatum = dto["Belegdatum"].ToNullableDateTime();
                // Belegjahr is converted to Int16 on the way back.
                bo.Belegjahr = dto["Belegjahr"].ToInt16();
                bo.Belegnummer = dto["Belegnummer"].ToString();
                bo.BelegnummerFormatiert = dto["BelegnummerFormatiert"].ToString();
                bo.Position = dto["Position"].ToString();

                // This hook has an empty body, so the entity receives only the fields above.
                FillFromDataContainerChildren(man, dto, bo);

			} catch (Exception ex) {
				belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper.TraceLog.Logger.Error(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
				throw;
			}
		}

        static void FillDataContainerChildren(VersandeinheitReferenzenEkVkDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitReferenzenEkVkItem bo)
		{
		
		}
		
		static void FillFromDataContainerChildren(Mandant man, VersandeinheitReferenzenEkVkDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitReferenzenEkVkItem bo)
		{
		
		}
		
		#endregion

	}
}
