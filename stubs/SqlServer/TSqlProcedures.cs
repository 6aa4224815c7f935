// Stand-in for Microsoft SQL Server: stored procedures. CREATE [OR ALTER] / ALTER PROCEDURE keeps the procedure
// (parameters and T-SQL body) in the table __procedures of the file; a StoredProcedure command or an EXEC statement
// runs the body with its parameters bound; an OUTPUT parameter hands its last value back (to the command's parameter,
// or in a batch to the variable passed as "@v OUTPUT").
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn
{
    internal sealed class TSqlProcedure
    {
        public string Name;
        public List<(string Name, string Default)> Parameters = new List<(string, string)>();
        public string Body;
        public bool IsTable;
        public HashSet<string> Outputs = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
    }

    internal static class TSqlProcedures
    {
        private const RegexOptions Opt = RegexOptions.IgnoreCase | RegexOptions.CultureInvariant | RegexOptions.Singleline;
        private static readonly Regex Create = new Regex(@"^\s*(?:CREATE\s+OR\s+ALTER|CREATE|ALTER)\s+PROC(?:EDURE)?\s+((?:\[?\w+\]?\.)?\[?\w+\]?)(.*?)\bAS\b(.*)$", Opt);
        private static readonly Regex Drop = new Regex(@"^\s*DROP\s+PROC(?:EDURE)?\s+(?:IF\s+EXISTS\s+)?((?:\[?\w+\]?\.)?\[?\w+\]?)\s*;?\s*$", Opt);
        private static readonly Regex Param = new Regex(@"@(\w+)\s+[\w]+(?:\s*\([^)]*\))?(?:\s*=\s*((?:'[^']*'|[^,\s]+)))?(?:\s+(OUTPUT|OUT|READONLY))?", Opt);
        private static readonly Regex LeadingComments = new Regex(@"^(?:\s*--[^\n]*\n|\s*/\*.*?\*/)*", RegexOptions.Singleline);
        private static readonly Regex Exec = new Regex(@"^\s*EXEC(?:UTE)?\s+((?:\[?\w+\]?\.)?\[?\w+\]?)(.*)$", Opt);

        /// <summary>
        /// Brackets and any schema are dropped, so dbo.P and another schema's P are one procedure
        /// here, whereas SQL Server keeps them apart by schema.
        /// </summary>
        private static string Bare(string name) => name.Replace("[", "").Replace("]", "").Split('.').Last();

        /// <summary>Handles CREATE/ALTER/DROP PROCEDURE; false when the text is none of these.</summary>
        public static bool TryDefine(TSqlConnection conn, string sql)
        {
            sql = LeadingComments.Replace(sql, "");
            if (TryDefineFunction(conn, sql)) return true;
            var m = Create.Match(sql);
            if (m.Success)
            {
                var head = m.Groups[2].Value.Trim();
                if (head.StartsWith("(") && head.EndsWith(")")) head = head.Substring(1, head.Length - 2);
                var prms = ParamList(head);
                Run(conn, "CREATE TABLE IF NOT EXISTS __procedures (Name TEXT NOT NULL PRIMARY KEY COLLATE NOCASE, Params TEXT, Body TEXT)", null);
                var name = Bare(m.Groups[1].Value);
                // With INSERT OR REPLACE, CREATE overwrites an existing procedure and ALTER
                // creates a missing one, whereas SQL Server rejects both.
                Run(conn, "INSERT OR REPLACE INTO __procedures (Name, Params, Body) VALUES ($n, $p, $b)",
                    new Dictionary<string, object> { { "$n", name }, { "$p", prms }, { "$b", m.Groups[3].Value.Trim() } });
                // sys.parameters: the parameters of every procedure by its OBJECT_ID (-rowid of __procedures)
                Run(conn, "DELETE FROM __procedure_parameters WHERE procedure_name = $n", new Dictionary<string, object> { { "$n", name } });
                int id = 0;
                foreach (var p in ParseParams(prms))
                    Run(conn, "INSERT INTO __procedure_parameters (object_id, procedure_name, name, parameter_id) SELECT -rowid, Name, $p, $i FROM __procedures WHERE Name = $n",
                        new Dictionary<string, object> { { "$n", name }, { "$p", "@" + p.Name }, { "$i", ++id } });
                return true;
            }
            m = Drop.Match(sql);
            if (m.Success)
            {
                Run(conn, "CREATE TABLE IF NOT EXISTS __procedures (Name TEXT NOT NULL PRIMARY KEY COLLATE NOCASE, Params TEXT, Body TEXT)", null);
                // Dropping a name that does not exist succeeds silently, whereas SQL Server raises
                // an error unless IF EXISTS is given.
                Run(conn, "DELETE FROM __procedures WHERE Name = $n", new Dictionary<string, object> { { "$n", Bare(m.Groups[1].Value) } });
                return true;
            }
            return false;
        }

        /// <summary>
        /// Only the name, the default and an OUTPUT mark are kept, and the declared type and
        /// READONLY are dropped, so arguments are bound as passed, without the conversion to the
        /// parameter's type that SQL Server applies.
        /// </summary>
        private static string ParamList(string head) =>
            string.Join(";", Param.Matches(head).Cast<Match>().Select(p => p.Groups[1].Value + "=" + (p.Groups[2].Success ? p.Groups[2].Value : "")
                                                                          + (p.Groups[3].Success && p.Groups[3].Value.StartsWith("OUT", StringComparison.OrdinalIgnoreCase) ? "=OUT" : "")));

        private static readonly Regex CreateFunction = new Regex(@"^\s*(?:CREATE\s+OR\s+ALTER|CREATE|ALTER)\s+FUNCTION\s+((?:\[?\w+\]?\.)?\[?\w+\]?)\s*\((.*?)\)\s*RETURNS\s+(TABLE|[\w]+(?:\s*\([^)]*\))?)\s*(?:WITH\s+\w+\s*)?AS\s*(.*)$", Opt);

        /// <summary>
        /// CREATE FUNCTION: a scalar function (RETURNS type AS BEGIN … RETURN … END) is registered as a SQLite
        /// function running its body; an inline table function (RETURNS TABLE AS RETURN SELECT …) is put in place
        /// of its calls. Both are kept in __functions.
        /// </summary>
        private static bool TryDefineFunction(TSqlConnection conn, string sql)
        {
            var m = CreateFunction.Match(sql);
            if (!m.Success) return false;
            var fn = new TSqlProcedure { Name = Bare(m.Groups[1].Value), Body = m.Groups[4].Value.Trim(), IsTable = m.Groups[3].Value.Equals("TABLE", StringComparison.OrdinalIgnoreCase) };
            Run(conn, "CREATE TABLE IF NOT EXISTS __functions (Name TEXT NOT NULL PRIMARY KEY COLLATE NOCASE, Params TEXT, Body TEXT, IsTable INTEGER)", null);
            Run(conn, "INSERT OR REPLACE INTO __functions (Name, Params, Body, IsTable) VALUES ($n, $p, $b, $t)",
                new Dictionary<string, object> { { "$n", fn.Name }, { "$p", ParamList(m.Groups[2].Value) }, { "$b", fn.Body }, { "$t", fn.IsTable ? 1 : 0 } });
            conn.LoadFunctions();
            return true;
        }

        /// <summary>The functions kept in the file.</summary>
        public static List<TSqlProcedure> LoadFunctions(TSqlConnection conn)
        {
            var list = new List<TSqlProcedure>();
            using (var cmd = conn.Inner.CreateCommand())
            {
                cmd.Transaction = conn.InnerTransaction;
                cmd.CommandText = "SELECT 1 FROM sqlite_master WHERE name = '__functions'";
                if (cmd.ExecuteScalar() == null) return list;
                cmd.CommandText = "SELECT Name, Params, Body, IsTable FROM __functions";
                using (var r = cmd.ExecuteReader())
                    while (r.Read())
                    {
                        var fn = new TSqlProcedure { Name = r.GetString(0), Body = r.GetString(2), IsTable = r.GetInt64(3) != 0 };
                        fn.Parameters.AddRange(ParseParams(r.IsDBNull(1) ? "" : r.GetString(1)));
                        list.Add(fn);
                    }
            }
            return list;
        }

        private static IEnumerable<(string Name, string Default)> ParseParams(string text)
        {
            foreach (var p in text.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                var parts = p.Split('=');
                yield return (parts[0], parts.Length > 1 ? parts[1] : "");
            }
        }

        public static bool IsOutput(TSqlProcedure proc, string name)
        {
            return proc.Outputs.Contains(name);
        }

        private static void Run(TSqlConnection conn, string sql, Dictionary<string, object> prms)
        {
            using (var cmd = conn.Inner.CreateCommand())
            {
                cmd.Transaction = conn.InnerTransaction;
                cmd.CommandText = sql;
                if (prms != null)
                    foreach (var kv in prms) cmd.Parameters.AddWithValue(kv.Key, kv.Value ?? DBNull.Value);
                cmd.ExecuteNonQuery();
            }
        }

        public static TSqlProcedure Load(TSqlConnection conn, string name)
        {
            using (var cmd = conn.Inner.CreateCommand())
            {
                cmd.Transaction = conn.InnerTransaction;
                cmd.CommandText = "SELECT 1 FROM sqlite_master WHERE name = '__procedures'";
                if (cmd.ExecuteScalar() == null) throw Missing(name);
                cmd.CommandText = "SELECT Params, Body FROM __procedures WHERE Name = $n";
                cmd.Parameters.AddWithValue("$n", Bare(name));
                using (var r = cmd.ExecuteReader())
                {
                    if (!r.Read()) throw Missing(name);
                    var proc = new TSqlProcedure { Name = Bare(name), Body = r.GetString(1) };
                    foreach (var p in (r.IsDBNull(0) ? "" : r.GetString(0)).Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                    {
                        var parts = p.Split('=');
                        proc.Parameters.Add((parts[0], parts.Length > 1 ? parts[1] : ""));
                        if (parts.Length > 2 && parts[2] == "OUT") proc.Outputs.Add(parts[0]);
                    }
                    return proc;
                }
            }
        }

        private static Exception Missing(string name) => new TSqlException("Could not find stored procedure '" + name + "'.", null);

        /// <summary>A command running the procedure's body with the given parameter values (declared defaults for the missing ones).</summary>
        public static TSqlCommand Prepare(TSqlConnection conn, TSqlProcedure proc, IDictionary<string, object> values)
        {
            var cmd = new TSqlCommand(proc.Body, conn);
            foreach (var (name, def) in proc.Parameters)
            {
                object v;
                if (!values.TryGetValue(name, out v))
                {
                    // A parameter with no default and no argument is bound as NULL, whereas SQL
                    // Server fails because the parameter was not supplied, and a numeric default
                    // is bound as decimal whatever type was declared.
                    if (def.Length == 0) v = DBNull.Value;
                    else if (def.StartsWith("'")) v = def.Substring(1, def.Length - 2);
                    else if (def.Equals("NULL", StringComparison.OrdinalIgnoreCase)) v = DBNull.Value;
                    else v = decimal.Parse(def, NumberStyles.Any, CultureInfo.InvariantCulture);
                }
                cmd.Parameters.Add(new SqliteParameter("@" + name, v ?? DBNull.Value));
            }
            return cmd;
        }

        /// <summary>The procedure of an EXEC statement and its arguments (@name = value or by position).</summary>
        public static bool TryParseExec(TSqlConnection conn, string sql, Func<string, object> evaluate, out TSqlProcedure proc, out Dictionary<string, object> values)
            => TryParseExec(conn, sql, evaluate, out proc, out values, out _);

        /// <summary>The same, with the arguments passed as "@variable OUTPUT": (parameter of the procedure, variable of the batch).</summary>
        public static bool TryParseExec(TSqlConnection conn, string sql, Func<string, object> evaluate, out TSqlProcedure proc, out Dictionary<string, object> values,
                                        out List<(string Parameter, string Variable)> outputs)
        {
            outputs = new List<(string, string)>();
            proc = null;
            values = null;
            var m = Exec.Match(sql);
            if (!m.Success) return false;
            proc = Load(conn, m.Groups[1].Value);
            values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            var args = m.Groups[2].Value.Trim();
            if (args.Length == 0) return true;
            int position = 0;
            foreach (var arg in SplitTop(args))
            {
                var a = arg.Trim();
                var named = Regex.Match(a, @"^@(\w+)\s*=\s*(.+)$", Opt);
                // A positional argument beyond the declared parameters throws
                // ArgumentOutOfRangeException instead of SQL Server's too-many-arguments error,
                // and a named argument the procedure does not declare is kept in values but never
                // bound by Prepare, whereas SQL Server rejects it.
                string name = named.Success ? named.Groups[1].Value : proc.Parameters[position].Name;
                var raw = named.Success ? named.Groups[2].Value : a;
                var expr = Regex.Replace(raw, @"\s+(OUTPUT|OUT)\s*$", "", RegexOptions.IgnoreCase);
                if (expr.Length != raw.Length && expr.Trim().StartsWith("@")) outputs.Add((name, expr.Trim().Substring(1)));
                values[name] = evaluate(expr);
                position++;
            }
            return true;
        }

        internal static IEnumerable<string> SplitTop(string s)
        {
            int depth = 0, start = 0;
            bool quote = false;
            for (int i = 0; i < s.Length; i++)
            {
                char c = s[i];
                if (c == '\'') quote = !quote;
                else if (quote) continue;
                else if (c == '(') depth++;
                else if (c == ')') depth--;
                else if (c == ',' && depth == 0) { yield return s.Substring(start, i - start); start = i + 1; }
            }
            yield return s.Substring(start);
        }
    }

    /// <summary>An error of the SQL Server stand-in, worded as SQL Server words it.</summary>
    public class TSqlException : System.Data.Common.DbException
    {
        public TSqlException(string message, Exception inner) : base(message, inner) { }
    }
}
