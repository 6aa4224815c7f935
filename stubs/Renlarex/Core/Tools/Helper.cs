// Stand-in for the Renlarex host type Renlarex.Core.Tools.Helper: helpers of the list tables of the UI.
using System.Data;

namespace Renlarex.Core.Tools
{
    public static class Helper
    {
        /// <summary>Deletes the last <paramref name="count"/> rows of <paramref name="table"/> (the rows just added).</summary>
        public static void DeleteNSuccessiveRows(DataTable table, int count)
        {
            for (var i = 0; i < count && table.Rows.Count > 0; i++)
                table.Rows[table.Rows.Count - 1].Delete();
        }
    }
}
