// Own missing class of belnetor.Sage100.Wawi.Module.RealTimeData, the base that 053's DisDispoBestandBelege names: the
// business process over the documents of the disposition stock (rows as the query gives them) and the helper that
// adds a document's user-defined fields to its row.
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Shared.RealTimeData.BusinessProcesses;
using Renlarex.Shared.RealTimeData.Common;

namespace belnetor.Sage100.Wawi.Module.RealTimeData
{
    public class DispobestandBelege : BusinessProcessBase
    {
        protected override RowSet GetData(RowSet rows)
        {
            return rows;
        }

        /// <summary>Fills each user-defined field of the document (table <paramref name="tabelle"/>) into the row.</summary>
        protected void FillUserFields(Row row, UserDefinedFieldValueCollection fields, string tabelle)
        {
            foreach (var field in fields)
                row.Fill(field.Name, field.Value);
        }
    }
}
