/*
 * Converts a PreisherkunftErfassung and its list of PreisherkunftItem objects to and from a
 * DataContainer. The container nests one PreisherkunftDataContainer per item in a child set named
 * PreisherkunftCollection. The Fill methods copy the client infos, the Beleg key, the version
 * stamp and the plain fields, then call the children methods. The children methods rebuild the
 * target list from scratch in both directions. The Timestamp bytes travel as a Base64 string in
 * VersionStamp, and each direction logs and rethrows any exception.
 */
using System;
using belnetor.Sage100.RealTimeData.Helper;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.DataContainers;
using belnetor.Sage100.Wawi.Konditionen.RealTimeData.DataContainers;

namespace belnetor.Sage100.Wawi.Konditionen.RealTimeData.DataContainers
{
	public class PreisherkunftErfassungDataContainer : DataContainer
	{
		/// <summary>
		/// Beleg is the only key part; KeyField2 and KeyField3 are not read anywhere in this class.
		/// </summary>
		private const string KeyField1 = "Beleg";
		private const string KeyField2 = "";
		private const string KeyField3 = "";
		
		public PreisherkunftErfassungDataContainer()
		{
            // Only the parameterless constructor creates the empty child set;
            // FillDataContainerChildren relies on it being present when it calls Clear.
            PreisherkunftCollection = new DataContainerSet<PreisherkunftDataContainer>();
        }

		/// <summary>
		/// This constructor does not create a child set itself, so PreisherkunftCollection holds
		/// whatever the wrapped container carries.
		/// </summary>
		public PreisherkunftErfassungDataContainer(DataContainer dc) : base(dc)
		{
		}

        public DataContainerSet<PreisherkunftDataContainer> PreisherkunftCollection
        {
            // The set is stored as a named child of the container rather than as a field, so it is
            // read and written through GetChild and SetChild.
            get { return GetChild<DataContainerSet<PreisherkunftDataContainer>>("PreisherkunftCollection"); }
            set { SetChild<DataContainerSet<PreisherkunftDataContainer>>(value, "PreisherkunftCollection"); }
        }
		#region DataConverter

		/// <summary>
		/// Converts a PreisherkunftErfassung to a PreisherkunftErfassungDataContainer.
		/// </summary>
		public static PreisherkunftErfassungDataContainer ToDataContainer(belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftErfassung bo)
		{
			PreisherkunftErfassungDataContainer dc = new PreisherkunftErfassungDataContainer();
			FillDataContainer(bo, dc);
			return dc;
		}

		/// <summary>
		/// Fills a PreisherkunftErfassungDataContainer from a PreisherkunftErfassung.
		/// </summary>
		public static void FillDataContainer(belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftErfassung bo, PreisherkunftErfassungDataContainer dto)
		{
			{
				try
				{
                    // Client Infos
                    var bag = bo.Bag;
                    // A missing or empty $uuid in the bag gets a fresh GUID before
                    // ClientInfosToContainer runs, so the helper receives a bag that already holds
                    // one; an existing value is kept.
                    if (!bo.Bag.ExistParameter("$uuid") || string.IsNullOrEmpty(bo.Bag.StringValues["$uuid"]))
                        bo.Bag.StringValues["$uuid"] = Guid.NewGuid().ToString();
                    
                    belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.ClientInfosToContainer(ref bag, dto);
					// A null Beleg is encoded as a single empty-string key part.
					dto.KeyValue = belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.EncodeKeys(bo.Beleg == null ? new string[] { string.Empty } : new string[] { bo.Beleg });
					// The timestamp bytes pass through ByteArrayToString and then Base64Encode;
					// FillFromDataContainer undoes these two steps in reverse order, so both sides
					// must change together.
					if (bo.Timestamp != null)
						dto.VersionStamp = Renlarex.Core.Tools.StringExtensions.Base64Encode(belnetor.Sage100.RealTimeData.Helper.ConverterTools.ByteArrayToString(bo.Timestamp));
					// These defaults cover the cases above that assigned nothing; for example, a
					// null Timestamp leaves VersionStamp as an empty string rather than null.
					if (dto.KeyValue == null) dto.KeyValue = String.Empty;
					if (dto.VersionStamp == null) dto.VersionStamp = String.Empty;
					if (dto.UuidValue == null) dto.UuidValue = String.Empty; //must be set
                    dto.Fill(KeyField1, bo.Beleg);

                    dto.Fill("Betrag", bo.Betrag);
                    dto.Fill("Menge", bo.Menge);
                    dto.Fill("MengeNks", bo.MengeNks);
                    dto.Fill("MitPosInfo", bo.MitPosInfo);
                    dto.Fill("Position", bo.Position);
                    dto.Fill("Wkz", bo.Wkz);
                    dto.Fill("HinweisText", bo.HinweisText);
                    dto.Fill("NurLesen", bo.NurLesen);
                    dto.Fill("PreisherkunftListLoadJson", bo.PreisherkunftListLoadJson);
                    dto.Fill("PreisherkunftListSaveJson", bo.PreisherkunftListSaveJson);

					//Children
					FillDataContainerChildren(bo, dto);
				}
				catch(Exception exp)
				{
                    belnetor.Sage100.Integration.Logging.TraceLog.LogException(exp);
					throw;
				}
			}
		}

		/// <summary>
		/// Converts the PreisherkunftCollection of a PreisherkunftErfassung to a set of PreisherkunftDataContainer.
		/// </summary>
		private static void FillDataContainerChildren(belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftErfassung bo, PreisherkunftErfassungDataContainer dto)
        {
            // Change DataContainer of Preisherkunftdaten
            DataContainerSet set = dto.PreisherkunftCollection;
            // Clearing first means that refilling the same container replaces the old lines
            // instead of appending to them.
            set.Clear();
            // A null item collection leaves an empty set rather than a missing child.
            if (bo.PreisherkunftCollection != null)
            {
                foreach (belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftItem preisherkunftItem in bo.PreisherkunftCollection)
                {
                    // Each item is converted by PreisherkunftDataContainer.ToDataContainer, and
                    // the collection's order is kept.
                    set.Add(PreisherkunftDataContainer.ToDataContainer(preisherkunftItem));
                }
            }
            // The filled set is stored again explicitly as the named child.
            dto.SetChild(set, "PreisherkunftCollection");
        }
		#endregion

		#region ValueConverter

		/// <summary>
		/// Converts a PreisherkunftErfassungDataContainer to a PreisherkunftErfassung.
		/// </summary>
		public static belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftErfassung FromDataContainer(Mandant man, PreisherkunftErfassungDataContainer dto)
		{
			var bo = new belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftErfassung();
			PreisherkunftErfassungDataContainer.FillFromDataContainer(man, bo, dto);
			return bo;
		}

		/// <summary>
		/// Fills a PreisherkunftErfassung from a PreisherkunftErfassungDataContainer.
		/// </summary>
		public static void FillFromDataContainer(Mandant man, belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftErfassung bo, PreisherkunftErfassungDataContainer dto)
		{
			{
				try
				{
                    // Client Infos
                    var bag = bo.Bag;
                    belnetor.Sage100.RealTimeData.Helper.DataContainerHelper.ContainerToClientInfos(ref bag, dto);
					// A null VersionStamp leaves bo.Timestamp unchanged; otherwise Base64Decode
					// and StringToByteArray reverse the encoding used when filling the container.
					if (dto.VersionStamp != null)
						bo.Timestamp = belnetor.Sage100.RealTimeData.Helper.ConverterTools.StringToByteArray(Renlarex.Core.Tools.StringExtensions.Base64Decode(dto.VersionStamp));

					// Key Item
					bo.Beleg = dto.GetValue<string>(KeyField1);

                    // Fields
                    bo.Betrag = dto.GetValue<decimal>("Betrag");
                    bo.Menge = dto.GetValue<decimal>("Menge");
                    bo.MengeNks = dto.GetInt16("MengeNks");
                    bo.Position = dto.GetValue<string>("Position");
                    bo.Wkz = dto.GetValue<string>("Wkz");
                    // MitPosInfo and NurLesen are read as Int16 and turned into booleans by
                    // ConversionHelper.ToBoolean.
                    bo.MitPosInfo = ConversionHelper.ToBoolean(dto.GetInt16("MitPosInfo"));
                    bo.HinweisText = dto.GetValue<string>("HinweisText");
                    bo.NurLesen = ConversionHelper.ToBoolean(dto.GetInt16("NurLesen"));
                    bo.PreisherkunftListLoadJson = dto.GetValue<string>("PreisherkunftListLoadJson");
                    bo.PreisherkunftListSaveJson = dto.GetValue<string>("PreisherkunftListSaveJson");

					//Childs verarbeiten
					FillFromDataContainerChildren(man, bo, dto);

				}
				catch(Exception exp)
				{
                    belnetor.Sage100.Integration.Logging.TraceLog.LogException(exp);
					throw;
				}
			}
		}

		/// <summary>
		/// Converts the set of PreisherkunftDataContainer to the PreisherkunftCollection of a PreisherkunftErfassung.
		/// </summary>
		private static void FillFromDataContainerChildren(Mandant man, belnetor.Sage100.Wawi.Konditionen.Preisherkunft.PreisherkunftErfassung bo, PreisherkunftErfassungDataContainer dto)
		{
            // aus PreisherkunftCollection ein Item bauen
            bo.PreisherkunftCollection.Clear();

            // The typed getter serves only as a null check; the child is then fetched untyped and
            // cast, and a child that is not a DataContainerSet leaves the cleared collection
            // empty.
            if (dto.PreisherkunftCollection != null)
            {
                var o = dto.GetChild("PreisherkunftCollection");
                DataContainerSet set = o as DataContainerSet;
                if (set != null)
                {
                    // The foreach casts each element to PreisherkunftDataContainer and converts it
                    // with the same Mandant.
                    foreach (PreisherkunftDataContainer preisherkunftDto in set)
                    {
                        var preisherkunftItem = PreisherkunftDataContainer.FromDataContainer(man, preisherkunftDto);
                        bo.PreisherkunftCollection.Add(preisherkunftItem);
                    }
                }
            }

		}
		#endregion

	}
}
