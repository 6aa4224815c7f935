/*
 * Repeats every incoming row a fixed number of times, given by the custom parameter rpAnzahl, to
 * build the row set for label printing. When the parameter is missing or not positive, the input
 * rows are returned untouched. Otherwise a new row set with the same columns is built, so rows A
 * and B with rpAnzahl 2 give A, A, B, B.
 */
using System;
using System.Linq;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Core;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.BusinessProcesses
{
    public class EtikettenDruckDataSourcePrepareByParameter : BusinessProcessBase
    {   
		#region EtikettenDruckDataSourcePrepareByParameter
        protected override RowSet GetData(RowSet rows)
        {

            TraceLog.LogVerbose("EtikettenDruckDataSourcePrepareByParameter.GetData BEGIN");

            if (CustomParameters.Count(p => p.Name == "rpAnzahl") == 0)
                return rows;
            int intAnz = ConversionHelper.ToInt32(CustomParameters.TryGetItem("rpAnzahl").Value);

            if (intAnz <= 0)
            {
                return rows;
            }
            // The new set takes over the input's Columns so that the repeated rows keep the same
            // column layout.
            RowSet rs = new RowSet()
            {
                Columns = rows.Columns
            };
            foreach (Row mrows in rows)
            {
                for (int i = 1; i <= intAnz; i++)
                {
                    // The copies of one input row are added one after another, which keeps the
                    // rows in their input order.
                    rs.Add(mrows);
                }
            }

            TraceLog.LogVerbose("EtikettenDruckDataSourcePrepareByParameter.GetData END");
            return rs;
        }

        protected override Row GetTotalLine(RowSet originalData, RowSet handledData, RowSet totalLineData)
        {
            Row rowResult = new Row();
            return rowResult;
        }

        protected override string Name
        {
            get { return "EtikettenDruckDataSourcePrepareByParameter"; }
        }

        protected override void Prepare()
        {
            
        }

        protected override void ValidateResult(BusinessProcessResult result)
        {
       
        }
		#endregion
    }
}
