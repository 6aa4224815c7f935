/*
 * Converts a serial-number record between its entity, a transport container and a second item type
 * that carries only the serial number. Both directions meet in two private methods. The
 * ToDataContainer and FillDataContainer overloads end in FillDto, which fills the container.
 * FromDataContainer, FromDataContainer2 and FillBo end in FillBoIntern, which fills the entity.
 * The serial number is the only value moved, and it is stored twice: as the encoded container key
 * and as the Seriennummer field. Either direction logs any exception and rethrows it.
 */
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common.Utilities;
using System;
using System.Diagnostics;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.DataContainers.MengenPosition
{
	/// <summary>
	/// The key is one field only, so the key encoded in FillDto and the key decoded in FillBoIntern
	/// each hold exactly one element.
	/// </summary>
	public class VersandeinheitMengenPositionSeriennummerDataContainer : DataContainer
	{
		// primary key infos
		internal const string KeyField1  = "Seriennummer";
		internal const string KeyField2  = "";
		internal const string KeyField3  = "";
		internal const string KeyField4  = "";
		internal const string KeyField5  = "";

		public VersandeinheitMengenPositionSeriennummerDataContainer()
		{
			
		}

		public VersandeinheitMengenPositionSeriennummerDataContainer(DataContainer dc)
			:base(dc)
		{
		}


		/// <summary>
		/// Creates an empty container and fills it from the entity; the Mandant is handed down to
		/// the child-fill step.
		/// </summary>
		public static VersandeinheitMengenPositionSeriennummerDataContainer ToDataContainer(Mandant man, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionSeriennummer item)
		{
			var dc = new VersandeinheitMengenPositionSeriennummerDataContainer();
			dc.FillDataContainer(man, item);
			return dc;
		}

		public static VersandeinheitMengenPositionSeriennummerDataContainer ToDataContainer(Mandant man, belnetor.RENROZO.Paletten.PalettePosSerienNummerItem item)
		{
			// The second item type is first wrapped in a new entity that holds only its
			// Seriennummer, then takes the entity path, so the container gets the same key and
			// field as from a real entity.
			var VersandeinheitMengenPositionSeriennummer = new belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionSeriennummer(man) { Seriennummer = item.Seriennummer };
			return ToDataContainer(man, VersandeinheitMengenPositionSeriennummer);
		}	

		public void FillDataContainer(Mandant man, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionSeriennummer bo)
		{
			FillDto(man, this, bo);
		}

		public static void FillDataContainer(Mandant man, VersandeinheitMengenPositionSeriennummerDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionSeriennummer bo)
		{
			FillDto(man, dto, bo);
		}

		public static void FillDataContainer(Mandant man, VersandeinheitMengenPositionSeriennummerDataContainer dto, belnetor.RENROZO.Paletten.PalettePosSerienNummerItem bo)
		{
			// Same wrapping as the ToDataContainer overload, but writes into an existing
			// container, replacing its key and Seriennummer field.
			var VersandeinheitMengenPositionSeriennummer = new belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionSeriennummer(man) { Seriennummer = bo.Seriennummer };
			FillDataContainer(man, dto, VersandeinheitMengenPositionSeriennummer);
		}

		public belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionSeriennummer FromDataContainer(Mandant man)
		{
			var bo = new belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionSeriennummer(man);
            FillBoIntern(man, bo, this);
            return bo;
		}	

		/// <summary>
		/// Goes through FromDataContainer, so FillBoIntern's rules apply, and copies only
		/// Seriennummer into the new item; a container filled from an item returns that item's
		/// serial number.
		/// </summary>
		public belnetor.RENROZO.Paletten.PalettePosSerienNummerItem FromDataContainer2(Mandant man)
		{
			var VersandeinheitMengenPositionSeriennummer = FromDataContainer(man);
			var result = new belnetor.RENROZO.Paletten.PalettePosSerienNummerItem()
			{
				Seriennummer = VersandeinheitMengenPositionSeriennummer.Seriennummer
			};
			return result;
		}

		public static void FillBo(Mandant man, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionSeriennummer bo, VersandeinheitMengenPositionSeriennummerDataContainer dto)
		{
			FillBoIntern(man, bo, dto);
		}

		static void FillDto(Mandant man, VersandeinheitMengenPositionSeriennummerDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionSeriennummer bo)
		{
			try
			{
				// set the client infos for the datacontainer
				var bag = bo.Bag;
				// Client infos are copied before anything else. The key that follows turns a null
				// or an empty Seriennummer into the same one-element key, so EncodeKeys always
				// receives exactly one entry.
				DataContainerHelper.ClientInfosToContainer(ref bag, dto);

				// fill the primary key
				dto.KeyValue = DataContainerHelper.EncodeKeys(
					string.IsNullOrEmpty(bo.Seriennummer) ? new [] { "" } : new [] { bo.Seriennummer });
				// The stamp is built from a new eight-byte array, not from the entity, so every
				// container of this class gets the same stamp; FillBoIntern never reads it back.
				dto.VersionStamp = ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();

				// primitive type properties
				// key fields are normally just filled with default values
				dto.Fill(KeyField1, bo.Seriennummer);

				// now fill any container children
				FillDataContainerChildren(man, dto, bo);
			}
			catch (Exception ex)
			{
				// Logs the message and stack trace, then a bare throw rethrows the original
				// exception with its stack trace intact.
				TraceLog.Logger.Error(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
				throw;
			}
		}
		
		static void FillBoIntern(Mandant man, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionSeriennummer bo, VersandeinheitMengenPositionSeriennummerDataContainer dto)
		{
			try
			{
				// set the client infos for the business object
				var bag = bo.Bag;
				// Client infos are restored to the entity before its key and fields are set.
				DataContainerHelper.ContainerToClientInfos(ref bag, dto);

				// fill primary key(s)
				var key = DataContainerHelper.DecodeKeys(dto.KeyValue);
				// The decoded key is applied only if it has at least one element. The assignment
				// from the Seriennummer field runs right after it without any condition, so that
				// field decides the final value.
				if (key != null && key.Length >= 1)
				{
					bo.Seriennummer = key[0];
				}

				// fill any other properties except the primary key fields
                bo.Seriennummer = Conversion.ToString(dto[KeyField1]);

                // now fill any container children
                FillFromDataContainerChildren(man, dto, bo);
            }
            catch (Exception ex)
            {
                TraceLog.Logger.Error(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
                throw;
            }
        }

		/// <summary>
		/// Empty hooks for child collections; both fill directions still call them last, so code
		/// added here runs after the key and field are set.
		/// </summary>
		static void FillDataContainerChildren(Mandant man, VersandeinheitMengenPositionSeriennummerDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionSeriennummer bo)
		{
			// child collections
		}

		static void FillFromDataContainerChildren(Mandant man, VersandeinheitMengenPositionSeriennummerDataContainer dto, belnetor.Sage100.Wawi.RENROZO.Paletten.Entities.MengenPosition.VersandeinheitMengenPositionSeriennummer bo)
		{
			// child collections
		}
	}
}
