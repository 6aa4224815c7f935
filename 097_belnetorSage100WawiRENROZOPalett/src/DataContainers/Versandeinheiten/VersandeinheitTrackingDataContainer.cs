/*
 * Copies a shipping-unit tracking entity into a generic key/value data container and builds one
 * back from it. ToDataContainer and both FillDataContainer overloads all end in FillDto, while
 * FromDataContainer and FillBo end in FillBoIntern. Both directions first move the entity's Bag
 * client infos and then handle a single-part key made from TrackingID. Next comes the version
 * stamp, followed by the event, article and quantity fields. Any exception is logged with its
 * stack trace and rethrown. The child hooks have empty bodies, so only these flat fields are
 * carried.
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

    
    public class VersandeinheitTrackingDataContainer : DataContainer
	{
		#region Definitions
	    /// <summary>
	    /// This is the container entry that holds TrackingID. It is the only key part; the other
	    /// two key names are not used to build the key.
	    /// </summary>
	    internal const string KeyField1 = "TrackingID";
        internal const string KeyField2 = "";
        internal const string KeyField3 = "";
	
		#endregion

        #region Constructors

        /// <summary>
        /// Gives ToDataContainer an empty container to fill.
        /// </summary>
        public VersandeinheitTrackingDataContainer() {

		}

        /// <summary>
        /// Wraps a container received in its generic form, so it can then be turned into an entity
        /// through FromDataContainer.
        /// </summary>
        public VersandeinheitTrackingDataContainer(DataContainer dc) : base(dc)
		{
		}

    
        #endregion

		#region Methods

        public static VersandeinheitTrackingDataContainer ToDataContainer(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitTrackingItem item)
		{
            var dto = new VersandeinheitTrackingDataContainer();
            dto.FillDataContainer(item);
            return dto;
		}
		
        public void FillDataContainer(belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitTrackingItem bo)
		{
			FillDto(this, bo);
		}
		
		public static void FillDataContainer(VersandeinheitTrackingDataContainer dto,
                                             belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitTrackingItem bo)
		{
			FillDto(dto, bo);
		}

		/// <summary>
		/// Returns a fresh entity. The Mandant is only handed on to FillFromDataContainerChildren.
		/// </summary>
		public belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitTrackingItem FromDataContainer(Mandant man)
		{
            var bo = new belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitTrackingItem();
			FillBoIntern(man, bo, this);
			return bo;
		}
				
		public static void FillBo(Renlarex.OfficeLine.Engine.Mandant man, 
                                  belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitTrackingItem bo, 
                                  VersandeinheitTrackingDataContainer dto)
		{
			FillBoIntern(man, bo, dto);
		}
		
        static void FillDto(VersandeinheitTrackingDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitTrackingItem bo)
		{
			try {
                var mDetailsInt = bo.Bag;
                belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.ClientInfosToContainer(ref mDetailsInt, dto);
			
				// The key always has exactly one part. For a TrackingID of 0 both branches produce
				// the same part, "0"; for 42 the part is "42".
				dto.KeyValue = belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.EncodeKeys(bo.TrackingID == 0 ? new [] { "0" } : new [] { bo.TrackingID.ToString() });
				// Without a timestamp, an eight-byte zero array is encoded instead, so
				// VersionStamp is never null after filling.
				dto.VersionStamp = bo.Timestamp != null ? belnetor.Sage100.RealTimeData.Helper.ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode() : belnetor.Sage100.RealTimeData.Helper.ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();

				// TrackingID is stored as a named field as well as in the encoded key.
				dto.Fill(KeyField1, bo.TrackingID);

                dto.Fill("Versandeinheit", bo.Versandeinheit);
                dto.Fill("Belegjahr", bo.Belegjahr);
                dto.Fill("StID", bo.StID);
                // Datum and AppDatum are stored as they are; FillBoIntern reads them back as
                // nullable DateTime values.
                dto.Fill("Datum", bo.Datum);
                dto.Fill("AppDatum", bo.AppDatum);
                dto.Fill("Benutzer", bo.Benutzer);
                dto.Fill("EventTyp", bo.EventTyp);
                dto.Fill("EventHauptId", bo.EventHauptId);
                dto.Fill("EventDetailiertId", bo.EventDetailiertId);
                dto.Fill("EventTypDetaliert", bo.EventTypDetaliert);
                dto.Fill("EventBezeichnung", bo.EventBezeichnung);
                dto.Fill("EventHauptIdBezeichnung", bo.EventHauptIdBezeichnung);
                dto.Fill("EventDetailiertIdBezeichnung", bo.EventDetailiertIdBezeichnung);
                dto.Fill("LagerWirkung", bo.LagerWirkung);
                dto.Fill("Artikelnummer", bo.Artikelnummer);
                // Menge is read back as a decimal, and Mengeneinheit travels beside it as text.
                dto.Fill("Menge", bo.Menge);
                dto.Fill("Mengeneinheit", bo.Mengeneinheit);

                // This hook has an empty body, so nothing beyond the fields above is written.
                FillDataContainerChildren(dto, bo);

			} catch (Exception ex) {
				// Using a bare throw after logging keeps the original stack trace for the caller.
				belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper.TraceLog.Logger.Error(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
				throw;
			}
		}
		
		static void FillBoIntern(Mandant man, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitTrackingItem bo, VersandeinheitTrackingDataContainer dto)
		{
			try {
				ParameterBag mDetails = bo.Bag;
                belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.ContainerToClientInfos(ref mDetails, dto);
				
				string[] keys = belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.DecodeKeys(dto.KeyValue);
				// The length check avoids indexing into an empty decoded key. If the check fails,
				// TrackingID keeps the value the entity already had.
				if (keys != null && keys.Length >= 1)
				{
					// TrackingID is taken only from the decoded key, not from its named field.
					bo.TrackingID = keys[0].ToInt32();
				}

				// The stamp is restored only when it is present. FillDto always sets it, so a
				// container filled by that method always supplies one.
				if (dto.VersionStamp != null)  bo.Timestamp = belnetor.Sage100.RealTimeData.Helper.ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());

				// Versandeinheit is read back as Int64 and Belegjahr as Int16. These conversions
				// have to match the entity's property types.
				bo.Versandeinheit = dto["Versandeinheit"].ToInt64();
                bo.Belegjahr = dto["Belegjahr"].ToInt16();
                bo.StID = dto["StID"].ToInt32();
                bo.Datum = dto["Datum"].ToNullableDateTime();
                bo.AppDatum = dto["AppDatum"].ToNullableDateTime();
                bo.Benutzer = dto["Benutzer"].ToString();
                bo.EventTyp = dto["EventTyp"].ToInt32();
                // EventHauptId, EventDetailiertId and LagerWirkung go through the nullable
                // helpers, so an absent value stays null. EventTyp and StID instead use plain
                // conversions that return non-nullable numbers.
                bo.EventHauptId = belnetor.Sage100.RealTimeData.Helper.DataContainerTools.GetNullableInt32(dto, "EventHauptId");
                bo.EventDetailiertId = belnetor.Sage100.RealTimeData.Helper.DataContainerTools.GetNullableInt32(dto, "EventDetailiertId");
                bo.EventTypDetaliert = dto["EventTypDetaliert"].ToString();
                bo.EventBezeichnung = dto["EventBezeichnung"].ToString();
                bo.EventHauptIdBezeichnung = dto["EventHauptIdBezeichnung"].ToString();
                bo.EventDetailiertIdBezeichnung = dto["EventDetailiertIdBezeichnung"].ToString();
                bo.LagerWirkung = belnetor.Sage100.RealTimeData.Helper.DataContainerTools.GetNullableInt16(dto, "LagerWirkung");
                bo.Artikelnummer = dto["Artikelnummer"].ToString();
                bo.Menge = dto["Menge"].ToDecimal();
                bo.Mengeneinheit = dto["Mengeneinheit"].ToString();

                // This hook has an empty body, so the entity receives only the fields above.
                FillFromDataContainerChildren(man, dto, bo);

			} catch (Exception ex) {
				belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper.TraceLog.Logger.Error(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
				throw;
			}
		}

        static void FillDataContainerChildren(VersandeinheitTrackingDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitTrackingItem bo)
		{
		
		}
		
		static void FillFromDataContainerChildren(Mandant man, VersandeinheitTrackingDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.Versandeinheiten.VersandeinheitTrackingItem bo)
		{
		
		}
		
		#endregion

	}
}
