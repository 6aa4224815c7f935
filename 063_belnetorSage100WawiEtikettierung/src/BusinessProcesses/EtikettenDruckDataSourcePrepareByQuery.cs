/*
 * Expands each incoming row by its own AnzahlEtiketten value, so every row appears once per label
 * wanted, in input order. For example, A with 2 and B with 1 give A, A, B. The result set takes
 * over the input's Columns.
 */
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Core;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Etikettierung.RealTimeData.BusinessProcesses
{
    public class EtikettenDruckDataSourcePrepareByQuery : BusinessProcessBase
    {   
		#region EtikettenDruckDataSourcePrepareByQuery
        protected override RowSet GetData(RowSet rows)
        {

            TraceLog.LogVerbose("EtikettenDruckDataSourcePrepareByQuery.GetData BEGIN");
            RowSet rs = new RowSet(){
                Columns = rows.Columns
                };
            foreach (Row mrows in rows)
            {
                // The count is read separately for each row, so rows in the same set can ask for
                // different numbers of labels.
                int intAnz = ConversionHelper.ToInt32(mrows["AnzahlEtiketten"]);
                // A count of zero or less skips the loop, so such a row drops out of the result
                // entirely, and A with 3 and B with 0 give only A, A, A.
                for (int i=1; i<= intAnz; i++)
                {
                    rs.Add(mrows);                      
                }                
            }

            TraceLog.LogVerbose("EtikettenDruckDataSourcePrepareByQuery.GetData END");
            return rs;
        }

        protected override Row GetTotalLine(RowSet originalData, RowSet handledData, RowSet totalLineData)
        {
            Row rowResult = new Row();
            return rowResult;
        }

        protected override string Name
        {
            get { return "EtikettenDruckDataSourcePrepareByQuery"; }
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
