/*
 * Reads the active rows of the abaMdeKommissionierzonen table for the current Mandant and hands
 * them to the business process framework as a RowSet that carries only Kommissionierzone and
 * Matchcode. KommissionierzoneItem is the type each database row is mapped onto by the query. No
 * total line is produced, and Prepare and ValidateResult do nothing.
 */
using Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Core;
using System;
using System.Linq;
using belnetor.Sage100.Integration.Data;

namespace belnetor.Sage100.Wawi.Extension.RealTimeData.BusinessProcessPrint
{
    /// <summary>
    /// Row shape for the query; Mandant is filled by the select * but is not copied into the output
    /// rows.
    /// </summary>
    internal class KommissionierzoneItem
    {
        #region Properties

        public int Mandant { get; set; }

        public string Kommissionierzone { get; set; }
        public string Matchcode { get; set; }
        #endregion
    }

    public class Kommissionierzonen : BusinessProcessBase
    {
        #region GetData

        protected override RowSet GetData(RowSet rows)
        {
            // The result reuses the incoming column definition, so the early return below still
            // yields a correctly shaped, empty set.
            var result = new RowSet { Columns = rows.Columns };

            // When the table does not exist in the main device's database, no query runs and the
            // empty set is returned.
            if (!DataSchemaHelper.ObjectExists(GenericDeviceDapper.RealConnection(Mandant.MainDevice), GenericDeviceDapper.RealTransaction(Mandant.MainDevice), "abaMdeKommissionierzonen")) return result;

            var sql = $"select * from abaMdeKommissionierzonen with (readuncommitted) where Mandant = @Mandant and Aktiv = -1";
            // Convert.ToInt16 throws OverflowException if the Mandant id lies outside the Int16
            // range, and nothing here catches it.
            var kommissionierzoneItems = Mandant.MainDevice.Query<KommissionierzoneItem>(sql, new { Mandant = Convert.ToInt16(Mandant.Id) }, true);
            foreach (var kommissionierzoneItem in kommissionierzoneItems)
            {
                var resultRow = new Row();
                resultRow["Kommissionierzone"] = kommissionierzoneItem.Kommissionierzone;
                resultRow["Matchcode"] = kommissionierzoneItem.Matchcode;
                result.Add(resultRow);
            }

            return result;
        }

        #endregion

        #region GetTotalLine

        protected override Row GetTotalLine(RowSet originalData, RowSet handledData, RowSet totalLineData)
        {
            // An empty row means the print gets no totals.
            return new Row();
        }

        #endregion

        #region Properties

        protected override string Name => "Kommissionierzonen";

        #endregion

        protected override void Prepare()
        {

        }

        protected override void ValidateResult(BusinessProcessResult result)
        {
            
        }



    }
}
