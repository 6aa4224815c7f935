/*
 * Runs DispoGraphData.PrepareData for the article, variant number and location taken from the
 * drilldown parent keys, on the mandant's main device connection and transaction. The row hook and
 * total-line hook add nothing of their own.
 */
using Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Core.Tools;

using System.Data.Common;
using belnetor.Sage100.Integration.Data;

using Renlarex.Core.Data;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.BusinessProcess
{
    public class DisArtikelGraph : Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses.BusinessProcessBase
    {
        protected override string Name => "DisArtikelGraph";

        /// <summary>
        /// Returns the incoming set unchanged, so rows reach the caller as supplied.
        /// </summary>
        protected override RowSet GetData(RowSet rows)
        {
            return rows;
        }

        /// <summary>
        /// Returns a fresh empty row, so no totals are computed here.
        /// </summary>
        protected override Row GetTotalLine(RowSet originalData, RowSet handledData, RowSet totalLineData)
        {
            return new Row();
        }

        protected override void Prepare()
        {
            // ParentKey6 is optional: when it is null, AuspraegungID stays 0. Otherwise its
            // unquoted value is converted, so a key value 12 gives 12.
            int AuspraegungID = 0;
            if (Drilldown.Keys.ParentKey6 != null)
                AuspraegungID = ConversionHelper.ToInt32((Drilldown.Keys.ParentKey6.Value.FormatUnQuoted()));

            // Keys 1 and 4 are passed as strings and key 2 as an integer.
            DispoGraphData.PrepareData(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id,
                 AuspraegungID,
                 ConversionHelper.ToString((Drilldown.Keys.ParentKey1.Value.FormatUnQuoted())), //Artikelnummer
                 ConversionHelper.ToInt32((Drilldown.Keys.ParentKey2.Value.FormatUnQuoted())), //Aspraegungsnummer
                 ConversionHelper.ToString((Drilldown.Keys.ParentKey4.Value.FormatUnQuoted()))); //Standort            
        }

        protected override void ValidateResult(Renlarex.Shared.RealTimeData.Core.BusinessProcessResult result)
        {
        }
    }
}
