/*
 * Picks the printer for a report from USysPrinters, letting rows for a specific user, computer or
 * client win over wildcard rows with '*' or Mandant 0.
 */
using belnetor.Shared.FromSage;
using System.Linq;
using System.Text;
using System.Data;
using Dapper;

namespace belnetor.Shared.Data
{
    public class DruckConfigData
    {
        public static string DruckerByDruckerKonfigOL(IDbConnection conn, IDbTransaction trans, short manId, string user, string computername, string report)
        {
            var sb = new StringBuilder();
            sb.Append("SELECT TOP 1 Drucker FROM USysPrinters WITH (ReadUnCommitted)");
            sb.Append(" WHERE Bericht = @Bericht");
            sb.Append("  AND (Mandant = @Mandant OR Mandant = 0)");
            sb.Append("  AND (UserName = @UserName OR UserName = '*')");
            sb.Append("  AND (ComputerName = @ComputerName OR ComputerName = '*')");
            // Priority is user, then computer, then Mandant. A positive manId sorts ahead of 0,
            // and a name ahead of '*' under a collation that sorts '*' low. With no matching row
            // the result is null.
            sb.Append(" ORDER BY UserName DESC");
            sb.Append(", ComputerName DESC");
            sb.Append(", Mandant DESC");

            var drucker = conn.ExecuteScalar<string>(sb.ToString(), new { Bericht = report, Mandant = manId, UserName = user, ComputerName = computername }, trans);

            return drucker;
        }
    }
}
