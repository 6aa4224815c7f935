/*
 * Supplies the available scale providers as a data source. GetData takes every provider from
 * ProviderHelper.Get and writes its assembly into "Provider" and its display name into "Title". A
 * null or empty list gives an empty row set with the incoming columns, and the total line is
 * always an empty row.
 */
using belnetor.Waage.Core;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Core;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses;

namespace belnetor.Sage100.Wawi.Waage.RealTimeData.BusinessProcesses
{
	public class WaageProviders : BusinessProcessBase
	{
		protected override RowSet GetData(RowSet rows)
		{
			var handledData	= new RowSet {Columns = rows.Columns};

            var providers = ProviderHelper.Get();

            if (providers == null || !providers.Any())
				return handledData;

			foreach (var item in providers)
			{
				var data		  = new Row();

                // The assembly value is what is stored as the selection key, and the display name
                // is only the visible text.
                data["Provider"] = item.Assembly;
                data["Title"]	  = item.DisplayName;

				handledData.Add(data);
			}

			return handledData;
		}

		protected override Row GetTotalLine(RowSet originalData, RowSet handledData, RowSet totalLineData)
		{
			var result		  = new Row();

			return result;
		}

		protected override string Name
		{
			get { return "WaageProviders"; }
		}

		protected override void Prepare()
		{
		}

		protected override void ValidateResult(BusinessProcessResult result)
		{
		}
	}
}
