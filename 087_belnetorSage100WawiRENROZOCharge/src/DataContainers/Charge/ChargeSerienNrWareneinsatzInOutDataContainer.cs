/*
 * Converts a goods-usage record between a ChargeSerienNrWareneinsatzItem and this key/value
 * DataContainer, in both directions. ToDataContainer and both FillDataContainer overloads funnel
 * into FillDtoWareneinsatz, while FromDataContainer and FillBo funnel into FillBoWareneinsatz, so
 * each direction has one place to change. Each direction first moves the item's Bag client infos,
 * then the version stamp, then the named fields, and finally calls the child hook. Both cores log
 * any exception and rethrow it, so a mapping failure still reaches the caller.
 */
using System; 
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.RealTimeData;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.RealTimeData.Common.Utilities;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataContainers.Charge
{
    /// <summary>
    /// Wareneinsatz DataContainer - SerienNrs, Chargen
    /// </summary>
    public class ChargeSerienNrWareneinsatzInOutDataContainer : DataContainer
    {
        #region Fields 

        /// <summary>
        /// "ID" is both the container field that holds the item's Id and the name the Id property
        /// reads and writes, so renaming it changes every mapping in this class.
        /// </summary>
        internal const string KeyField1 = "ID";
        internal const string KeyField2 = null;
        internal const string KeyField3 = null;

        #endregion Fields

        #region Constructor
        public ChargeSerienNrWareneinsatzInOutDataContainer()
        {
        }

        public ChargeSerienNrWareneinsatzInOutDataContainer(DataContainer dc) : base(dc)
        {
        }
        #endregion Constructor

        #region Properties

        /// <summary>
        /// Reads the "ID" entry through DataContainerTools.GetInt32 and writes it through the
        /// indexer, so it shares the same entry that FillDtoWareneinsatz sets from bo.Id.
        /// </summary>
        public int Id
        {
            get { return DataContainerTools.GetInt32(this, KeyField1); }
            set { this[KeyField1] = value; }
        }


        #endregion Properties

        #region Funcitons
        /// <summary>
        /// Creates an empty container and maps the item into it; FromDataContainer is the reverse
        /// direction.
        /// </summary>
        public static ChargeSerienNrWareneinsatzInOutDataContainer ToDataContainer(ChargeSerienNrWareneinsatzItem item)
        {
            var dc = new ChargeSerienNrWareneinsatzInOutDataContainer();
            dc.FillDataContainer(item);
            return dc;
        }

        public void FillDataContainer(ChargeSerienNrWareneinsatzItem bo)
        {
            FillDtoWareneinsatz(this, bo);
        }
        /// <summary>
        /// Static form for filling a container built elsewhere, for example one created with the
        /// DataContainer copy constructor; it runs the same mapping as the instance overload.
        /// </summary>
        public static void FillDataContainer(ChargeSerienNrWareneinsatzInOutDataContainer dto, ChargeSerienNrWareneinsatzItem bo)
        {
            FillDtoWareneinsatz(dto, bo);
        }

        /// <summary>
        /// Builds a fresh item, so fields missing from the container keep the item's defaults;
        /// FillBo writes into an existing item instead and leaves its missing fields unchanged.
        /// </summary>
        public ChargeSerienNrWareneinsatzItem FromDataContainer(Mandant man)
        {
            var bo = new ChargeSerienNrWareneinsatzItem();
            FillBoWareneinsatz(man, bo, this);

            return bo;
        }
        
        public static void FillBo(Mandant man, ChargeSerienNrWareneinsatzItem bo, ChargeSerienNrWareneinsatzInOutDataContainer dto)
        {
            FillBoWareneinsatz(man, bo, dto);
        }


        #region core

        private static void FillDtoWareneinsatz(ChargeSerienNrWareneinsatzInOutDataContainer dto, ChargeSerienNrWareneinsatzItem bo)
        {
            try
            {
                var clientInfos = bo.Bag;
                // The item's Bag client infos are copied into the container before any field is
                // written.
                DataContainerHelper.ClientInfosToContainer(ref clientInfos, dto);

                // The key value is built from Id alone, matching the single key field of this
                // container.
                dto.KeyValue = DataContainerHelper.EncodeKeys(bo.Id.ToString());

                // When the item has no Timestamp yet, eight zero bytes are encoded instead, so the
                // container still carries a VersionStamp.
                dto.VersionStamp = bo.Timestamp != null
                    ? ConverterTools.ByteArrayToString(bo.Timestamp).Base64Encode()
                    : ConverterTools.ByteArrayToString(new byte[8]).Base64Encode();

               
                dto.Fill(KeyField1, bo.Id);
                dto.Fill("Artikelnummer", bo.Artikelnummer);
                dto.Fill("AuspraegungId", bo.AuspraegungId);
                dto.Fill("Charge", bo.Charge);
                dto.Fill("Matchcode", bo.Matchcode);
                dto.Fill("Seriennummer", bo.Seriennummer);
                dto.Fill("WEArtikelnummer", bo.WEArtikelnummer);
                dto.Fill("WEAuspraegungId", bo.WEAuspraegungId);
                dto.Fill("WEMatchcode", bo.WEMatchcode);
                dto.Fill("WECharge", bo.WECharge);
                dto.Fill("WESeriennummer", bo.WESeriennummer);
                dto.Fill("Bemerkungen", bo.Bemerkungen);
                dto.Fill("Datum", bo.Datum);
                dto.Fill("FaBelId", bo.FaBelId);
                dto.Fill("Arbeitsplatznummer", bo.Arbeitsplatznummer);
                dto.Fill("StatusBearbeiter", bo.StatusBearbeiter);
                dto.Fill("StatusDatum", bo.StatusDatum);
                dto.Fill("Source", bo.Source);
                dto.Fill("Herkunft", bo.Herkunft);
                // A null abaFreigabeStatus is written as 0, so a round trip turns null into 0 when
                // FillBoWareneinsatz reads it back with ToInt16.
                dto.Fill("abaFreigabeStatus", bo.abaFreigabeStatus.GetValueOrDefault() );
                dto.Fill("abaFreigabeStatusShow", bo.abaFreigabeStatusShow );
                dto.Fill("WareneinsatzId", bo.WareneinsatzId );
                dto.Fill("MachineId", bo.MachineId );
                // The raw Timestamp is also stored as a field, but FillBoWareneinsatz restores
                // Timestamp only from VersionStamp.
                dto.Fill("Timestamp", bo.Timestamp);
                
                // Child mapping runs last, after every scalar field is in the container.
                FillDataContainerChildren(dto, bo);
            }
            catch (Exception ex)
            {
                // Message and stack trace are logged, and the bare throw rethrows the same
                // exception with its original stack trace.
                TraceLog.LogError(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
                throw;
            }
        }

        // von DataContainer in Business Element 
             
        private static void FillBoWareneinsatz(Mandant man, ChargeSerienNrWareneinsatzItem bo, ChargeSerienNrWareneinsatzInOutDataContainer dto)
        {
            try
            {
                var clientInfos = bo.Bag;
                // Client infos go back into the item's Bag before any field is read.
                DataContainerHelper.ContainerToClientInfos(ref clientInfos, dto);

                // VersionStamp is decoded in the reverse order of its encoding: first
                // Base64-decoded, then turned back into bytes.
                if (dto.VersionStamp != null) bo.Timestamp = ConverterTools.StringToByteArray(dto.VersionStamp.Base64Decode());
                // Each field is copied only when the container holds it; for example, a container
                // without "Charge" leaves bo.Charge as it was. Id comes from the field here,
                // because KeyValue is not decoded in this direction.
                if (dto.ContainsField(KeyField1)) bo.Id = dto[KeyField1].ToInt32();
                // Mandant is always taken from the passed Mandant's Id, never from the container,
                // so every item gets the caller's client.
                bo.Mandant = man.Id;
                if (dto.ContainsField("Artikelnummer")) bo.Artikelnummer = dto["Artikelnummer"].SafeConvertToString();
                if (dto.ContainsField("AuspraegungId")) bo.AuspraegungId = dto["AuspraegungId"].ToInt32();
                if (dto.ContainsField("Charge")) bo.Charge = dto["Charge"].SafeConvertToString();
                if (dto.ContainsField("Matchcode")) bo.Matchcode = dto["Matchcode"].SafeConvertToString();
                if (dto.ContainsField("Seriennummer")) bo.Seriennummer = dto["Seriennummer"].SafeConvertToString();
                if (dto.ContainsField("WEArtikelnummer")) bo.WEArtikelnummer = dto["WEArtikelnummer"].SafeConvertToString();
                if (dto.ContainsField("WEAuspraegungId")) bo.WEAuspraegungId = dto["WEAuspraegungId"].ToInt32();
                if (dto.ContainsField("WECharge")) bo.WECharge = dto["WECharge"].SafeConvertToString();
                if (dto.ContainsField("WEMatchcode")) bo.WEMatchcode = dto["WEMatchcode"].SafeConvertToString();
                if (dto.ContainsField("WESeriennummer")) bo.WESeriennummer = dto["WESeriennummer"].SafeConvertToString();
                if (dto.ContainsField("Bemerkungen")) bo.Bemerkungen = dto["Bemerkungen"].SafeConvertToString();
                if (dto.ContainsField("Datum")) bo.Datum = dto["Datum"].ToDateTime();
                // FaBelId and StatusDatum use nullable readers, so they can come back as null,
                // matching their nullable item properties.
                if (dto.ContainsField("FaBelId")) bo.FaBelId = dto.GetNullableInt32("FaBelId");
                if (dto.ContainsField("Arbeitsplatznummer")) bo.Arbeitsplatznummer = dto["Arbeitsplatznummer"].SafeConvertToString();
                if (dto.ContainsField("StatusBearbeiter")) bo.StatusBearbeiter = dto["StatusBearbeiter"].SafeConvertToString();
                if (dto.ContainsField("StatusDatum")) bo.StatusDatum = dto["StatusDatum"].ToNullableDateTime();
                if (dto.ContainsField("Source")) bo.Source = dto["Source"].SafeConvertToString();
                if (dto.ContainsField("Herkunft")) bo.Herkunft = dto["Herkunft"].SafeConvertToString();
                // The status is read back as Int16, so the 0 written for a null status returns as
                // 0.
                if (dto.ContainsField("abaFreigabeStatus")) bo.abaFreigabeStatus = dto["abaFreigabeStatus"].ToInt16(); 
                if (dto.ContainsField("abaFreigabeStatusShow")) bo.abaFreigabeStatusShow = dto["abaFreigabeStatusShow"].SafeConvertToString();
                if (dto.ContainsField("WareneinsatzId")) bo.WareneinsatzId = dto["WareneinsatzId"].ToInt32();
                if (dto.ContainsField("MachineId")) bo.MachineId = dto["MachineId"].SafeConvertToString();
                
                 
                FillFromDataContainerChildren(man, dto, bo);
            }
            catch (Exception ex)
            {
                TraceLog.LogError(ex.Message + " " + Environment.NewLine + "StackTrace:" + Environment.NewLine + ex.StackTrace);
                throw;
            }
        }


        #endregion core

        #region DataContainer Children

        private static void FillDataContainerChildren(ChargeSerienNrWareneinsatzInOutDataContainer dto, ChargeSerienNrWareneinsatzItem bo)
        {
        }

        private static void FillFromDataContainerChildren(Mandant man, ChargeSerienNrWareneinsatzInOutDataContainer dto, ChargeSerienNrWareneinsatzItem bo)
        {
        }
        #endregion DataContainer Children
        #endregion Funcitons
    }
}
