/*
 * Serves Wareneinsatz records to the real-time data layer through a three-part key made of article
 * number, charge and Auspraegung id. PrepareMetadata names those fields as primary keys, and
 * GetItem decodes the key parts in the same order and asks a ChargenManager for the record.
 * GetTemplate returns an unbound empty container and GetList an empty set. Every result is wrapped
 * in a DataActionResult, and GetItem turns both a missing record and any exception into NotFound.
 */
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Properties;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataContainers.Charge;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Helper;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Common;
using Renlarex.OfficeLine.Shared.RealTimeData;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;
using System;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataServices.Charge
{
    public class WareneinsatzDataService : DataServiceBase
    {

        public WareneinsatzDataService()
        {
           
        }

        /// <summary>
        /// Each key slot is set only when the structure actually contains that field, and metadata
        /// that is not a DataStructure is left untouched. The slot order here has to match the key
        /// order that GetItem reads.
        /// </summary>
        public override void PrepareMetadata(DataObjectBase rawMetadata)
        {
            var metadataSet = rawMetadata as DataStructure;

            if (metadataSet != null)
            {
                if (metadataSet.Fields.TryGetItem("Artikelnummer") != null)
                {
                    metadataSet.PrimaryKeyField1 = "Artikelnummer";
                }

                if (metadataSet.Fields.TryGetItem("Charge") != null)
                {
                    metadataSet.PrimaryKeyField2 = "Charge";
                }

                if (metadataSet.Fields.TryGetItem("AuspraegungId") != null)
                {
                    metadataSet.PrimaryKeyField3 = "AuspraegungId";
                }
            }
        }

        public override DataActionResult<DataContainer> GetTemplate(DataActionRequest request)
        {
            var template = new WareneinsatzContainer();
            DataContainer dc = WareneinsatzDataContainer.ToDataContainer(template);
            // The template gets an empty key and version stamp, so it refers to no stored record.
            dc.KeyValue = string.Empty;
            dc.VersionStamp = string.Empty;
            return DataActionResult.Succeeded(dc);
        }

        public override DataActionResult<DataContainer> GetItem(DataActionRequest request)
        {
            // The key arrives as one encoded string. Index 0 is the article number, 1 the charge
            // and 2 the Auspraegung id, matching the primary key order set in PrepareMetadata.
            string[] keys =  Renlarex.OfficeLine.Shared.RealTimeData.DataServiceBase.DecodeKeys(request.Key);

            try
            {
                using (ChargenManager manager = new ChargenManager(
               this.Mandant, this.Context))
                {
                    string articleNumber = ConversionHelper.ToString(keys[0]);
                    string charge = ConversionHelper.ToString(keys[1]);
                    int auspraegungId = ConversionHelper.ToInt32(keys[2]);

                    // Both job ids start at 0 and are passed by reference, but whatever
                    // GetWareneinsatz writes back is not used here.
                    int wareneinsatzDebitorJobId =  0;
                    int wareneinsatzKreditorJobId = 0;

                    // The arguments are passed as article, Auspraegung id, then charge, which
                    // differs from the key order.
                    var item = manager.GetWareneinsatz(
                                                       articleNumber,
                                                       auspraegungId,
                                                       charge,
                                                       ref wareneinsatzDebitorJobId,
                                                       ref wareneinsatzKreditorJobId,
                                                       true
                                                       );
                    if (item is null)
                    {
                        return DataActionResult.NotFound<DataContainer>();
                    }

                    var dataContainer = WareneinsatzDataContainer.ToDataContainer(item);
                    return DataActionResult.Succeeded<DataContainer>(dataContainer);
                }
            }
            catch (Exception ex)
            {
                // Indexing the keys happens inside the try, so a key with fewer than three parts
                // is logged and reported as NotFound, the same as an absent record.
                TraceLog.LogException(ex);
                return DataActionResult.NotFound<DataContainer>();
            }
        }

        /// <summary>
        /// Always returns an empty set as a success, so list requests yield no rows.
        /// </summary>
        public override DataActionResult<DataContainerSet> GetList(DataActionRequest request)
        {
            var containerSet = new DataContainerSet();
            return DataActionResult.Succeeded(containerSet);
        }
    }
}
