/*
 * Supplies a list of weighing-slip report layouts as a data source. GetData reads the designer
 * label list for "rptWiegeschein" and turns each entry into a row with its key in "Report" and its
 * name in "Title". The total line is an empty row, and Prepare and ValidateResult do nothing.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Core;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses;

namespace belnetor.Sage100.Wawi.Waage.RealTimeData.BusinessProcesses
{
	public class ReportWiegeschein : BusinessProcessBase
	{
		protected override RowSet GetData(RowSet rows)
		{
			// The result keeps the columns of the incoming row set but none of its rows, so only
			// the rows built below are returned.
			var handledData	= new RowSet {Columns = rows.Columns};

			var wiegescheine = DruckAppDesignerData.EtikettenListeAppDesigner(
													Mandant.GlobalDevice.RealConnection(),
													Mandant.GlobalDevice.RealTransaction(),
													CommonConstants.LibraryVersion,													
													"rptWiegeschein");

			// If the list is null or empty, the result is an empty row set with the incoming
			// columns rather than null.
			if (wiegescheine == null || !wiegescheine.Any())
				return handledData;

			foreach (var item in wiegescheine)
			{
				var data		  = new Row();

                data["Report"]   = item.KeyValue;
                data["Title"]	  = item.Name;

				handledData.Add(data);
			}

			return handledData;
		}

		/// <summary>
		/// Returns an empty row, so this source shows no totals.
		/// </summary>
		protected override Row GetTotalLine(RowSet originalData, RowSet handledData, RowSet totalLineData)
		{
			var result		  = new Row();

			return result;
		}

		protected override string Name
		{
			get { return "ReportWiegeschein"; }
		}

		protected override void Prepare()
		{
		}

		protected override void ValidateResult(BusinessProcessResult result)
		{
		}
	}
}
