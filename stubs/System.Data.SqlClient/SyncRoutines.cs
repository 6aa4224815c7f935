// Stand-in for the sync objects of 117_belnetorDataSync/sql that SQLite cannot run (T-SQL functions over
// INFORMATION_SCHEMA/sys.*, a procedure with dynamic SQL): the same results, worked out in C# from the SQLite
// file's own schema. Used by SqlConnection (functions) and SqlCommand (procedure, CROSS APPLY of the index function).
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;
using SqlServerStandIn;

namespace System.Data.SqlClient
{
    internal static class SyncRoutines
    {
        public const string CreateTableFunction = "abafSyncDefinitionCreateTableSqlight";
        public const string CreateIndexFunction = "abafSyncDefinitionCreateIndexSqlight";
        public const string InsertsValuesProcedure = "abaProcSyncDefinitionGetInsertsValues";
        // the index scripts as a JSON array, under a name of its own (the T-SQL function of the same name is kept too)
        private const string IndexScriptsJson = "StandInSyncIndexScripts";

        // "cross apply dbo.abafSyncDefinitionCreateIndexSqlight(a, b)" -> a join on the rows of the function's JSON array
        private static readonly Regex ApplyIndexFunction = new Regex(@"\bcross\s+apply\s+(?:\[?dbo\]?\.)?\[?" + CreateIndexFunction + @"\]?\s*\(([^()]*)\)",
            RegexOptions.IgnoreCase);

        public static void Register(TSqlConnection conn, string file)
        {
            conn.RegisterFunction(CreateTableFunction, a => CreateTableScript(file, Convert.ToInt32(a[0]), Convert.ToString(a[1])));
            conn.RegisterFunction(IndexScriptsJson, a => ToJsonArray(CreateIndexScripts(file, Convert.ToInt32(a[0]), Convert.ToString(a[1]))));
        }

        public static string RewriteApply(string sql)
        {
            if (!ApplyIndexFunction.IsMatch(sql))
                return sql;
            sql = ApplyIndexFunction.Replace(sql, m => $"inner join json_each({IndexScriptsJson}({m.Groups[1].Value})) as idx_rows");
            return Regex.Replace(sql, @"^(\s*select\s+)indexText\b", "$1idx_rows.value as indexText", RegexOptions.IgnoreCase);
        }

        /// <summary>
        /// Text of the procedure: one result set, the column list first, then one SQLite value tuple per row.
        /// </summary>
        public static string InsertsValuesSql(string file, int appId, string tableName, string tableJoin, string filter)
        {
            var columns = Columns(file, appId, tableName).Select(c => c.Name).ToList();
            if (columns.Count == 0)
                throw new InvalidOperationException($"Invalid object name '{tableName}'.");
            var list = string.Join(",", columns.Select(c => "[" + c + "]"));
            var tuple = string.Join(" || ',' || ", columns.Select(c => $"quote([{tableName}].[{c}])"));
            return $"select Line from (select 0 as o, '{list.Replace("'", "''")}' as Line union all select 1, {tuple} from [{tableName}] {tableJoin} {filter}) x order by o";
        }

        private static string CreateTableScript(string file, int appId, string tableName)
        {
            var columns = Columns(file, appId, tableName);
            if (columns.Count == 0)
                return null; // no such table: like the T-SQL function, no script
            var keys = columns.Where(c => c.Pk > 0).OrderBy(c => c.Pk).Select(c => "[" + c.Name + "]").ToList();
            var sb = new StringBuilder($"create table [{tableName}] (");
            sb.Append(string.Join(", ", columns.Select(c => $"[{c.Name}] {SqliteType(c.Type)}")));
            if (keys.Count > 0)
                sb.Append(", primary key (" + string.Join(", ", keys) + ")");
            return sb.Append(")").ToString();
        }

        private static IEnumerable<string> CreateIndexScripts(string file, int appId, string tableName)
        {
            var synced = new HashSet<string>(Columns(file, appId, tableName).Select(c => c.Name), StringComparer.OrdinalIgnoreCase);
            var result = new List<string>();
            using (var conn = Open(file))
            {
                var indexes = Rows(conn, "select name, [unique] from pragma_index_list($t) where origin = 'c'", tableName)
                    .Select(r => (Name: Convert.ToString(r[0]), Unique: Convert.ToInt64(r[1]) == 1)).ToList();
                foreach (var index in indexes)
                {
                    var cols = Rows(conn, "select name from pragma_index_info($t) order by seqno", index.Name).Select(r => Convert.ToString(r[0])).ToList();
                    if (cols.Count == 0 || !cols.All(synced.Contains))
                        continue;
                    result.Add($"create {(index.Unique ? "unique " : "")}index [{tableName}_{index.Name}] on [{tableName}] ({string.Join(", ", cols.Select(c => "[" + c + "]"))})");
                }
            }
            return result;
        }

        /// <summary>
        /// Synced columns of a table: those listed in abaSyncDefinitionColumns, or all when none are listed; never Timestamp.
        /// </summary>
        private static List<(string Name, string Type, long Pk)> Columns(string file, int appId, string tableName)
        {
            using (var conn = Open(file))
            {
                var all = Rows(conn, "select name, type, pk from pragma_table_info($t) order by cid", tableName)
                    .Select(r => (Name: Convert.ToString(r[0]), Type: Convert.ToString(r[1]), Pk: Convert.ToInt64(r[2])))
                    .Where(c => !c.Name.Equals("Timestamp", StringComparison.OrdinalIgnoreCase)).ToList();
                var listed = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                using (var cmd = conn.CreateCommand())
                {
                    cmd.CommandText = "select ColumnName from abaSyncDefinitionColumns where AppId = $a and TableName = $t";
                    cmd.Parameters.AddWithValue("$a", appId);
                    cmd.Parameters.AddWithValue("$t", tableName);
                    using (var r = cmd.ExecuteReader())
                        while (r.Read()) listed.Add(r.GetString(0));
                }
                return listed.Count == 0 ? all : all.Where(c => listed.Contains(c.Name)).ToList();
            }
        }

        private static string SqliteType(string declared)
        {
            var t = (declared ?? "").ToLowerInvariant();
            if (Regex.IsMatch(t, @"^(bit|tinyint|smallint|int|integer|bigint)\b")) return "integer";
            if (Regex.IsMatch(t, @"^(decimal|numeric|money|smallmoney|float|real)\b")) return "real";
            if (Regex.IsMatch(t, @"^(binary|varbinary|image|blob)\b")) return "blob";
            return "text";
        }

        private static SqliteConnection Open(string file)
        {
            var conn = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = file, Mode = SqliteOpenMode.ReadOnly }.ToString());
            conn.Open();
            return conn;
        }

        private static List<object[]> Rows(SqliteConnection conn, string sql, string name)
        {
            var rows = new List<object[]>();
            using (var cmd = conn.CreateCommand())
            {
                cmd.CommandText = sql;
                cmd.Parameters.AddWithValue("$t", name);
                using (var r = cmd.ExecuteReader())
                {
                    while (r.Read())
                    {
                        var values = new object[r.FieldCount];
                        r.GetValues(values);
                        rows.Add(values);
                    }
                }
            }
            return rows;
        }

        private static string ToJsonArray(IEnumerable<string> values)
        {
            return "[" + string.Join(",", values.Select(v => "\"" + v.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"")) + "]";
        }
    }
}
