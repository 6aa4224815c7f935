/*
 * Maps one PreisherkunftItem to and from a flat DataContainer. ToDataContainer and
 * FromDataContainer create the target object and hand it to the matching Fill method. Each Fill
 * method copies the client infos between the item's bag and the container, then the Key field,
 * then a fixed list of named fields. Enum values are stored as short and cast back on read, so
 * both directions must use the same field names and value types. Both Fill methods log any
 * exception and rethrow it.
 */
using System;
using belnetor.Sage100.RealTimeData.Helper;
using Renlarex.Core.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.DataContainers;

namespace belnetor.Sage100.Wawi.Konditionen.RealTimeData.DataContainers
{
	public class PreisherkunftDataContainer : DataContainer
	{
		/// <summary>
		/// Name of the container field that holds CollectionKey; only KeyField1 is used by the fill
		/// methods below.
		/// </summary>
		internal const string KeyField1 = "Key";
		internal const string KeyField2 = "";
		internal const string KeyField3 = "";


		public PreisherkunftDataContainer()
		{
		}

		/// <summary>
		/// Passes the given container to the base constructor; no fields are set here.
		/// </summary>
		public PreisherkunftDataContainer(DataContainer dc) : base(dc)
		{
		}


		#region DataConverter

		/// <summary>
		/// Converts a PreisherkunftItem to a PreisherkunftDataContainer.
		/// </summary>
		public static PreisherkunftDataContainer ToDataContainer(belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftItem bo)
		{
			PreisherkunftDataContainer dc = new PreisherkunftDataContainer();
			FillDataContainer(bo, dc);
			return dc;
		}

		/// <summary>
		/// Fills a PreisherkunftDataContainer from a PreisherkunftItem.
		/// </summary>
		public static void FillDataContainer(belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftItem bo, PreisherkunftDataContainer dto)
		{
			try
			{
                // Client Infos
                var bag = bo.Bag;
                // A property cannot be passed by ref, so the bag is first copied into a local for
                // ClientInfosToContainer.
                belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.ClientInfosToContainer(ref bag, dto);

                //KeyValue
                dto.KeyValue = belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.EncodeKeys(bo.CollectionKey == null ? new string[] { String.Empty } : new string[] { bo.CollectionKey });
                dto.Fill(KeyField1, bo.CollectionKey);

                dto.Fill("Abzug", bo.Abzug);
                dto.Fill("Betrag", bo.Betrag);
                dto.Fill("BetragManuell", bo.BetragManuell);
                dto.Fill("Bezeichnung", bo.Bezeichnung);
                dto.Fill("Ebene", bo.Ebene);
                dto.Fill("Gesamt", bo.Gesamt);
                // The container field is named ME while the item property is Mengeneinheit;
                // FromDataContainer reads the same ME name.
                dto.Fill("ME", bo.Mengeneinheit);
                // TemplateTyp, PosType and Preisherkunft are written as short; FromDataContainer
                // reads them with GetInt16 and casts them back to their enum types, so changing an
                // enum's numeric values changes what is stored.
                dto.Fill("TemplateTyp", (short)bo.TemplateTyp);
                dto.Fill("PosType", (short)bo.GridPosType);
                dto.Fill("Preisherkunft", (short)bo.Preisherkunft);
                dto.Fill("Prozentsatz", bo.Prozentsatz);
                dto.Fill("ProzentsatzManuell", bo.ProzentsatzManuell);
                dto.Fill("BelegPositionUuid", bo.BelegPositionUuid);
                dto.Fill("BelegRabattIndex", bo.BelegRabattIndex);
                dto.Fill("BelegStaffelrabattId", bo.BelegStaffelrabattId);
                dto.Fill("KonditionId", bo.KonditionId);
                dto.Fill("StaffelMenge", bo.StaffelMenge);


				//Children
				FillDataContainerChildren(bo, dto);
			}
			catch(Exception exp)
			{
                // Logging happens here, and the bare throw rethrows the original exception with
                // its stack trace.
                belnetor.Sage100.Integration.Logging.TraceLog.LogException(exp);
				throw;
			}
		}

		private static void FillDataContainerChildren(belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftItem bo, PreisherkunftDataContainer dto)
		{
		}
		#endregion

		#region ValueConverter

		/// <summary>
		/// Converts a PreisherkunftDataContainer to a PreisherkunftItem.
		/// </summary>
		public static belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftItem FromDataContainer(Mandant man, PreisherkunftDataContainer dto)
		{
			var bo = new belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftItem();
			PreisherkunftDataContainer.FillFromDataContainer(man, bo, dto);
			return bo;
		}

		/// <summary>
		/// Fills a PreisherkunftItem from a PreisherkunftDataContainer.
		/// </summary>
		public static void FillFromDataContainer(Mandant man, belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftItem bo, PreisherkunftDataContainer dto)
		{
			try
			{
                // Client Infos
                var bag = bo.Bag;
                // Client infos flow the other way here, from the container into the item's bag.
                belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.ContainerToClientInfos(ref bag, dto);

				// Key Item
                bo.CollectionKey = dto.GetValue<string>(KeyField1);

				// Fields
                bo.Abzug = dto.GetValue<decimal>("Abzug");
                bo.Betrag = dto.GetValue<decimal>("Betrag");
                bo.BetragManuell = dto.GetValue<decimal>("BetragManuell");
                bo.Bezeichnung = dto.GetValue<string>("Bezeichnung");
                // Ebene and BelegRabattIndex are read as Int16 and the two ids as Int32, while the
                // fill side writes them unconverted, so a round trip relies on the stored values
                // fitting these widths.
                bo.Ebene = dto.GetInt16("Ebene");
                bo.Gesamt = dto.GetValue<decimal>("Gesamt");
                bo.Mengeneinheit = dto.GetValue<string>("ME");
                bo.TemplateTyp = (belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftTemplateTypes)dto.GetInt16("TemplateTyp");
                bo.GridPosType = (belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftPosTypes)dto.GetInt16("PosType");
                bo.Preisherkunft = (belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftTyp)dto.GetInt16("Preisherkunft");
                bo.Prozentsatz = dto.GetValue<decimal>("Prozentsatz");
                bo.ProzentsatzManuell = dto.GetValue<decimal>("ProzentsatzManuell");
                bo.BelegPositionUuid = dto.GetValue<string>("BelegPositionUuid");
                bo.BelegRabattIndex = dto.GetInt16("BelegRabattIndex");
                bo.BelegStaffelrabattId = dto.GetInt32("BelegStaffelrabattId");
                bo.KonditionId = dto.GetInt32("KonditionId");
                bo.StaffelMenge = dto.GetValue<decimal>("StaffelMenge");

				//Childs verarbeiten
				FillFromDataContainerChildren(man, bo, dto);

			}
			catch(Exception exp)
			{
                belnetor.Sage100.Integration.Logging.TraceLog.LogException(exp);
				throw;
			}
		}

		private static void FillFromDataContainerChildren(Mandant man, belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftItem bo, PreisherkunftDataContainer dto)
		{
		}
		#endregion
	}
}
