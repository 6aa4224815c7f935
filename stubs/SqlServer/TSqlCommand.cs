// Stand-in for Microsoft SQL Server: a DbCommand that translates its T-SQL text and runs it on SQLite.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn
{
    public sealed class TSqlCommand : DbCommand
    {
        private readonly SqliteCommand _inner = new SqliteCommand();
        private TSqlConnection _connection;

        public TSqlCommand() { }
        public TSqlCommand(string commandText, TSqlConnection connection = null)
        {
            CommandText = commandText;
            Connection = connection;
        }

        public override string CommandText { get; set; }
        public override int CommandTimeout { get => _inner.CommandTimeout; set => _inner.CommandTimeout = value; }
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        protected override DbConnection DbConnection
        {
            get => _connection;
            set => _connection = (TSqlConnection)value;
        }
        protected override DbParameterCollection DbParameterCollection => _inner.Parameters;
        /// <summary>
        /// The transaction set here is stored but never read: statements run in the connection's
        /// InnerTransaction instead. SqlClient, by contrast, throws when a command's transaction
        /// does not match the connection's pending one.
        /// </summary>
        protected override DbTransaction DbTransaction { get; set; }
        /// <summary>
        /// Does nothing in this stub, unlike SqlClient, where Cancel tries to stop a command that
        /// is running.
        /// </summary>
        public override void Cancel() { }
        /// <summary>
        /// Does nothing in this stub, unlike SqlClient, where Prepare makes a prepared version of
        /// the command on the server.
        /// </summary>
        public override void Prepare() { }
        protected override DbParameter CreateDbParameter() => new TSqlParameter();

        /// <summary>The SQLite text this command runs.</summary>
        public string TranslatedText => WritableViews(InlineTableFunctions(TSqlTranslator.Translate(CommandText)));

        private static readonly Regex WriteTarget = new Regex(@"^[\s;]*(?:WITH\b.*?\)\s*)?(?:UPDATE|INSERT\s+INTO|DELETE\s+FROM)\s+\[?(\w+)\]?", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex SingleTableView = new Regex(@"\bAS\s+SELECT\s+\*\s+FROM\s+\[?(\w+)\]?\s*;?\s*$", RegexOptions.IgnoreCase);

        /// <summary>A write to a view that is SELECT * of one table (the ERP's KHK* names of its ELBELOR* tables) goes to that
        /// table, also after a leading WITH clause (050's ;WITH … UPDATE … FROM … JOIN …): SQL Server writes through such a view,
        /// SQLite does not.</summary>
        private string WritableViews(string sql)
        {
            var m = WriteTarget.Match(sql);
            if (!m.Success || _connection == null) return sql;
            string view;
            using (var cmd = _connection.Inner.CreateCommand())
            {
                cmd.Transaction = _connection.InnerTransaction;
                cmd.CommandText = "SELECT sql FROM sqlite_master WHERE type = 'view' AND name = $n COLLATE NOCASE";
                cmd.Parameters.AddWithValue("$n", m.Groups[1].Value);
                view = cmd.ExecuteScalar() as string;
            }
            var table = view == null ? null : SingleTableView.Match(view);
            if (table == null || !table.Success) return sql;
            return Regex.Replace(sql, @"(?<![\w.@$])\[?" + Regex.Escape(m.Groups[1].Value) + @"\]?(?!\w)", table.Groups[1].Value, RegexOptions.IgnoreCase);
        }

        private static readonly Regex ParameterName = new Regex(@"(?<![@\w])@(\w+)");

        /// <summary>A call of an inline table function becomes its query, the parameters replaced by the arguments.</summary>
        private string InlineTableFunctions(string sql)
        {
            if (_connection == null || _connection.TableFunctions.Count == 0) return sql;
            foreach (var fn in _connection.TableFunctions.Values)
            {
                var call = new Regex(@"(?<![\w.@])\[?" + Regex.Escape(fn.Name) + @"\]?\s*\(", RegexOptions.IgnoreCase);
                int from = 0;
                Match m;
                while ((m = call.Match(sql, from)).Success)
                {
                    var args = new List<string>();
                    int depth = 0, start = m.Index + m.Length, end = -1;
                    for (int i = start; i < sql.Length && end < 0; i++)
                    {
                        if (sql[i] == '(') depth++;
                        else if (sql[i] == ')') { if (depth == 0) { args.Add(sql.Substring(start, i - start)); end = i; } else depth--; }
                        else if (sql[i] == ',' && depth == 0) { args.Add(sql.Substring(start, i - start)); start = i + 1; }
                    }
                    if (end < 0) break;
                    var values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                    for (int i = 0; i < fn.Parameters.Count && i < args.Count; i++) values[fn.Parameters[i].Name] = "(" + args[i].Trim() + ")";
                    var body = Regex.Replace(fn.Body, @"^RETURN\s*", "", RegexOptions.IgnoreCase).Trim();
                    if (body.StartsWith("(") && body.EndsWith(")")) body = body.Substring(1, body.Length - 2);
                    var literals = new List<string>();
                    var code = TSqlTranslator.Protect(TSqlTranslator.Translate(body), literals);
                    code = ParameterName.Replace(code, p => values.TryGetValue(p.Groups[1].Value, out var v) ? v : p.Value);
                    var inlined = "(SELECT * FROM (" + TSqlTranslator.Restore(code, literals).Trim() + "))";
                    sql = sql.Substring(0, m.Index) + inlined + sql.Substring(end + 1);
                    from = m.Index + inlined.Length;
                }
            }
            return sql;
        }

        private SqliteCommand Prepared(string sql)
        {
            if (_connection == null) throw new InvalidOperationException("Connection property has not been initialized.");
            _inner.Connection = _connection.Inner;
            _inner.Transaction = _connection.InnerTransaction;
            _inner.CommandText = MatchParameterCase(NumbersToDateColumns(sql));
            foreach (SqliteParameter p in _inner.Parameters)
            {
                // A parameter whose Value is null binds as NULL here. SqlClient sends no value for
                // it, and SQL Server then reports that parameter as not supplied.
                if (p.Value == null) p.Value = DBNull.Value;
                else if (p.Value is decimal || p.Value is Guid || p.Value is DateTime)
                {
                    var v = SqlServerFunctions.ToSqlite(p.Value);
                    p.ResetSqliteType();
                    p.Value = v;
                }
                else if (p.Value is char ch) p.Value = ch.ToString();
            }
            return _inner;
        }

        private static readonly Regex InsertValues = new Regex(@"^\s*INSERT\s+INTO\s+\[?(\w+)\]?\s*\((?<c>[^()]*)\)\s*VALUES\s*\((?<v>(?:[^()']|'[^']*'|(?<o>\()|(?<-o>\)))*(?(o)(?!)))\)\s*;?\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex UpdateSet = new Regex(@"^\s*UPDATE\s+\[?(\w+)\]?\s+SET\s(?<v>.*?)(?:\bWHERE\b.*)?$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex SetParameter = new Regex(@"^\s*\[?(\w+)\]?\s*=\s*(@\w+)\s*$");
        private static readonly Regex DateTimeType = new Regex(@"^(datetime2?|smalldatetime|date)$", RegexOptions.IgnoreCase);

        /// <summary>A float parameter stored as such in a datetime column by INSERT … VALUES or UPDATE … SET becomes that date, as
        /// SQL Server converts it (days from 1900-01-01: 011's AppendOaDateTimeInParameter binds an OLE date less two days).</summary>
        private string NumbersToDateColumns(string sql)
        {
            var floats = _inner.Parameters.Cast<SqliteParameter>().Where(p => p.Value is double || p.Value is float)
                               .Select(p => "@" + p.ParameterName.TrimStart('@', '$', ':')).ToList();
            if (floats.Count == 0 || _connection == null) return sql;
            var m = InsertValues.Match(sql);
            if (!m.Success) m = UpdateSet.Match(sql);
            if (!m.Success) return sql;
            var types = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            using (var cmd = _connection.Inner.CreateCommand())
            {
                cmd.Transaction = _connection.InnerTransaction;
                cmd.CommandText = "SELECT name, type FROM pragma_table_info($t)";
                cmd.Parameters.AddWithValue("$t", m.Groups[1].Value);
                using (var r = cmd.ExecuteReader())
                    while (r.Read()) types[r.GetString(0)] = r.GetString(1);
            }
            string Date(string column, string value)
            {
                var v = value.Trim();
                return types.TryGetValue(column.Trim().Trim('[', ']'), out var type) && DateTimeType.IsMatch(type) && floats.Contains(v, StringComparer.OrdinalIgnoreCase)
                    ? value.Replace(v, "TSQL_CONVERT('" + type.ToLowerInvariant() + "', " + v + ", NULL)") : value;
            }
            var items = TSqlProcedures.SplitTop(m.Groups["v"].Value).ToList();
            if (m.Groups["c"].Success)
            {
                var columns = TSqlProcedures.SplitTop(m.Groups["c"].Value).ToList();
                if (columns.Count != items.Count) return sql;
                for (int i = 0; i < items.Count; i++) items[i] = Date(columns[i], items[i]);
            }
            else
                for (int i = 0; i < items.Count; i++)
                {
                    var a = SetParameter.Match(items[i]);
                    if (a.Success) items[i] = items[i].Substring(0, a.Groups[2].Index) + Date(a.Groups[1].Value, a.Groups[2].Value) + items[i].Substring(a.Groups[2].Index + a.Groups[2].Length);
                }
            var g = m.Groups["v"];
            return sql.Substring(0, g.Index) + string.Join(",", items) + sql.Substring(g.Index + g.Length);
        }

        private static readonly Regex ParameterToken = new Regex(@"(?<![@\w])@(\w+)");

        /// <summary>SQL Server compares parameter names without case: @tokens of the text take the spelling of the given parameters.</summary>
        private string MatchParameterCase(string sql)
        {
            if (_inner.Parameters.Count == 0 || sql.IndexOf('@') < 0) return sql;
            var names = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (SqliteParameter p in _inner.Parameters) names[p.ParameterName.TrimStart('@', '$', ':')] = p.ParameterName.TrimStart('@', '$', ':');
            var literals = new List<string>();
            var code = TSqlTranslator.Protect(sql, literals);
            code = ParameterToken.Replace(code, m => names.TryGetValue(m.Groups[1].Value, out var n) ? "@" + n : m.Value);
            return TSqlTranslator.Restore(code, literals);
        }

        /// <summary>SQLite binds input parameters only: OUTPUT parameters of a text command run as variables of the batch.</summary>
        private T WithOutputsAsVariables<T>(Func<T> run)
        {
            var outputs = _inner.Parameters.Cast<SqliteParameter>().Where(p => p.Direction != ParameterDirection.Input).Select(p => (p, p.Direction)).ToList();
            if (outputs.Count == 0 || CommandType == CommandType.StoredProcedure) return run();
            foreach (var (p, _) in outputs)
            {
                p.Direction = ParameterDirection.Input;
                if (p.Value == null) p.Value = DBNull.Value;
            }
            try { return run(); }
            finally
            {
                foreach (var (p, d) in outputs) p.Direction = d;
            }
        }

        public override int ExecuteNonQuery() => WithOutputsAsVariables(ExecuteNonQueryCore);

        private int ExecuteNonQueryCore()
        {
            try
            {
                if (CommandType == CommandType.StoredProcedure)
                {
                    var definition = TSqlProcedures.Load(_connection, CommandText);
                    using (var proc = ProcedureCommand(definition, ParameterValues()))
                    {
                        int n = proc.ExecuteNonQuery();
                        CopyOutputs(definition, proc);
                        return n;
                    }
                }
                if (_connection != null && TSqlProcedures.TryDefine(_connection, CommandText)) return -1;
                var text = TranslatedText;
                var script = TSqlScript.Parse(text) ?? TSqlScript.SplitStatements(text);
                if (script == null)
                {
                    int n = Prepared(text).ExecuteNonQuery();
                    AddRowVersionTriggers(text);
                    return n;
                }
                int rows = 0;
                Run(script, null, ref rows);
                return rows;
            }
            catch (SqliteException ex) when (ex.SqliteExtendedErrorCode == 1555 || ex.SqliteExtendedErrorCode == 2067)
            {
                throw KeyViolation(ex);
            }
        }

        private static readonly Regex ConstraintTable = new Regex(@"constraint failed: \[?(\w+)\]?\.", RegexOptions.IgnoreCase);

        /// <summary>A duplicate key, worded as SQL Server words it.</summary>
        private static TSqlException KeyViolation(SqliteException ex)
        {
            var m = ConstraintTable.Match(ex.Message);
            var table = m.Success ? m.Groups[1].Value : "?";
            // Every duplicate, a UNIQUE index violation (2067) included, gets PRIMARY KEY wording,
            // with a constraint named PK_ plus the table and the schema dbo. SQL Server instead
            // names the real constraint and words unique-index duplicates differently.
            return new TSqlException("Violation of PRIMARY KEY constraint 'PK_" + table + "'. Cannot insert duplicate key in object 'dbo." + table + "'.", ex);
        }

        private static readonly Regex CreateTableName = new Regex(@"^\s*CREATE\s+TABLE\s+(?:IF\s+NOT\s+EXISTS\s+)?\[?(\w+)\]?", RegexOptions.IgnoreCase);
        private static readonly Regex RowVersionColumn = new Regex(@"\[?(\w+)\]?\s+ROWVERSION\b", RegexOptions.IgnoreCase);

        /// <summary>A rowversion column gets the next value of the database's counter (@@DBTS) on every insert and update.</summary>
        private void AddRowVersionTriggers(string translated)
        {
            var t = CreateTableName.Match(translated);
            if (!t.Success) return;
            foreach (Match c in RowVersionColumn.Matches(translated))
            {
                string table = t.Groups[1].Value, col = c.Groups[1].Value;
                foreach (var ev in new[] { "INSERT", "UPDATE" })
                {
                    Prepared("CREATE TRIGGER IF NOT EXISTS [__rv_" + table + "_" + col + "_" + ev + "] AFTER " + ev + " ON [" + table + "] BEGIN "
                             + "UPDATE __dbts SET v = v + 1; UPDATE [" + table + "] SET [" + col + "] = (SELECT DBTS_BLOB(v) FROM __dbts) WHERE rowid = NEW.rowid; END").ExecuteNonQuery();
                }
            }
        }

        /// <summary>OUTPUT parameters get the values the procedure left in them.</summary>
        private void CopyOutputs(TSqlProcedure definition, TSqlCommand proc)
        {
            foreach (SqliteParameter p in _inner.Parameters)
            {
                if (p.Direction == ParameterDirection.Input) continue;
                var name = p.ParameterName.TrimStart('@', '$', ':');
                if (p.Direction == ParameterDirection.ReturnValue) { p.Value = proc.ReturnValue ?? DBNull.Value; continue; }
                if (!definition.Outputs.Contains(name)) continue;
                foreach (SqliteParameter q in proc._inner.Parameters)
                    if (string.Equals(q.ParameterName.TrimStart('@'), name, StringComparison.OrdinalIgnoreCase)) p.Value = TSqlDataReader.ConvertTo(q.Value, ClrType(p.DbType));
            }
        }

        private static Type ClrType(DbType t)
        {
            switch (t)
            {
                case DbType.Int16: return typeof(short);
                case DbType.Int32: return typeof(int);
                case DbType.Int64: return typeof(long);
                case DbType.Byte: return typeof(byte);
                case DbType.Boolean: return typeof(bool);
                case DbType.Decimal: case DbType.Currency: return typeof(decimal);
                case DbType.Double: case DbType.Single: return typeof(double);
                case DbType.Date: case DbType.DateTime: case DbType.DateTime2: return typeof(DateTime);
                case DbType.Guid: return typeof(Guid);
                case DbType.Binary: return typeof(byte[]);
                default: return typeof(string);
            }
        }

        private Dictionary<string, object> ParameterValues()
        {
            var values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            foreach (SqliteParameter p in _inner.Parameters)
                values[p.ParameterName.TrimStart('@', '$', ':')] = p.Value;
            return values;
        }

        private TSqlCommand ProcedureCommand(TSqlProcedure proc, IDictionary<string, object> values)
        {
            var cmd = TSqlProcedures.Prepare(_connection, proc, values);
            cmd.CommandTimeout = CommandTimeout;
            return cmd;
        }

        /// <summary>The value of an EXEC argument: a parameter of this command or a constant expression.</summary>
        private object Evaluate(string expr)
        {
            expr = expr.Trim();
            var values = ParameterValues();
            if (expr.StartsWith("@") && values.TryGetValue(expr.Substring(1), out var v)) return v;
            return Prepared("SELECT " + TSqlTranslator.Translate(expr)).ExecuteScalar();
        }

        public override object ExecuteScalar()
        {
            using (var r = ExecuteDbDataReader(CommandBehavior.Default))
            {
                return r.Read() && r.FieldCount > 0 ? r.GetValue(0) : null;
            }
        }

        /// <summary>
        /// The behavior argument is ignored, so CommandBehavior.CloseConnection, SingleRow and the
        /// like have no effect. In SqlClient, by contrast, closing a CloseConnection reader also
        /// closes its connection.
        /// </summary>
        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            try { return WithOutputsAsVariables(ExecuteReaderCore); }
            catch (SqliteException ex) when (ex.SqliteExtendedErrorCode == 1555 || ex.SqliteExtendedErrorCode == 2067)
            {
                throw KeyViolation(ex);
            }
        }

        private DbDataReader ExecuteReaderCore()
        {
            if (CommandType == CommandType.StoredProcedure)
            {
                var definition = TSqlProcedures.Load(_connection, CommandText);
                var proc = ProcedureCommand(definition, ParameterValues());
                var reader = proc.ExecuteReader();
                // Output values are copied as soon as the reader is handed back. SqlClient fills
                // output parameters only after the reader is closed.
                CopyOutputs(definition, proc);
                return reader;
            }
            if (_connection != null && TSqlProcedures.TryDefine(_connection, CommandText)) return new DataTableReader(new DataTable());
            var text = TranslatedText;
            var script = TSqlScript.Parse(text);
            if (script == null) return new TSqlDataReader(Prepared(text).ExecuteReader());
            var tables = new List<DataTable>();
            int rows = 0;
            Run(script, tables, ref rows);
            if (tables.Count == 0) tables.Add(new DataTable());
            return new DataTableReader(tables.ToArray());
        }

        /// <summary>The value of the RETURN statement that ended the batch (functions, procedures).</summary>
        internal object ReturnValue { get; private set; }

        private static readonly Regex Declare = new Regex(@"^DECLARE\s+(.*)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex SetVariable = new Regex(@"^SET\s+@(\w+)\s*=\s*(.*)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex SetOption = new Regex(@"^SET\s+\w+", RegexOptions.IgnoreCase);
        private static readonly Regex SelectAssign = new Regex(@"^SELECT\s+@\w+\s*=", RegexOptions.IgnoreCase);
        private static readonly Regex Assignment = new Regex(@"^\s*@(\w+)\s*=\s*(.*)$", RegexOptions.Singleline);
        private static readonly Regex ExecuteSql = new Regex(@"^EXEC(?:UTE)?\s+(?:\w+\.)*sp_executesql\s+(.*)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex ReturnStatement = new Regex(@"^RETURN\b\s*(.*)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex VariableDeclaration = new Regex(@"^\s*@(\w+)\s+(?:AS\s+)?[\w]+(?:\s*\([^)]*\))?(?:\s*=\s*(.*))?$", RegexOptions.IgnoreCase | RegexOptions.Singleline);

        /// <summary>A T-SQL variable: a parameter of this command.</summary>
        private void SetVariableValue(string name, object value)
        {
            foreach (SqliteParameter p in _inner.Parameters)
                if (string.Equals(p.ParameterName.TrimStart('@', '$', ':'), name, StringComparison.OrdinalIgnoreCase))
                {
                    p.ResetSqliteType();
                    p.Value = value ?? DBNull.Value;
                    return;
                }
            _inner.Parameters.Add(new SqliteParameter("@" + name, value ?? DBNull.Value));
        }

        private object Scalar(string expr)
        {
            var v = Prepared("SELECT " + expr).ExecuteScalar();
            return v is DBNull ? null : v;
        }

        private bool Run(List<TSqlNode> nodes, List<DataTable> results, ref int rows)
        {
            foreach (var node in nodes)
            {
                if (node is TSqlIf branch)
                {
                    var conditionValue = Prepared("SELECT CASE WHEN " + branch.Condition + " THEN 1 ELSE 0 END").ExecuteScalar();
                    if (Run(Convert.ToInt64(conditionValue) != 0 ? branch.Then : branch.Else, results, ref rows)) return true;
                }
                else if (node is TSqlWhile loop)
                {
                    for (int guard = 0; Convert.ToInt64(Prepared("SELECT CASE WHEN " + loop.Condition + " THEN 1 ELSE 0 END").ExecuteScalar()) != 0; guard++)
                    {
                        // A WHILE loop that passes a million iterations stops with an exception
                        // here, unlike SQL Server, which sets no such limit.
                        if (guard > 1000000) throw new TSqlException("WHILE loop does not end: " + loop.Condition, null);
                        if (Run(loop.Body, results, ref rows)) return true;
                    }
                }
                else
                {
                    var st = (TSqlStatement)node;
                    Match m;
                    if ((m = Declare.Match(st.Sql)).Success)
                    {
                        foreach (var part in TSqlProcedures.SplitTop(m.Groups[1].Value))
                        {
                            var d = VariableDeclaration.Match(part);
                            if (d.Success) SetVariableValue(d.Groups[1].Value, d.Groups[2].Success && d.Groups[2].Value.Trim().Length > 0 ? Scalar(d.Groups[2].Value) : null);
                        }
                    }
                    else if ((m = SetVariable.Match(st.Sql)).Success)
                        SetVariableValue(m.Groups[1].Value, Scalar(m.Groups[2].Value));
                    else if (SetOption.IsMatch(st.Sql) || TSqlTranslator.IsWord(st.Sql, 0, "PRINT")) { }
                    else if (SelectAssign.IsMatch(st.Sql))
                        SelectIntoVariables(st.Sql);
                    else if ((m = ReturnStatement.Match(st.Sql)).Success)
                    {
                        ReturnValue = m.Groups[1].Value.Trim().Length > 0 ? Scalar(m.Groups[1].Value) : null;
                        return true;
                    }
                    else if ((m = ExecuteSql.Match(st.Sql)).Success)
                    {
                        // EXEC sp_executesql @stmt [, N'@a int, …' [, @a = value | value]…]: the text runs as a batch of its own with those parameters
                        var args = TSqlProcedures.SplitTop(m.Groups[1].Value).ToList();
                        var names = args.Count > 1 ? Regex.Matches(Convert.ToString(Evaluate(args[1])), @"@(\w+)").Cast<Match>().Select(x => x.Groups[1].Value).ToList() : new List<string>();
                        using (var cmd = new TSqlCommand(Convert.ToString(Evaluate(args[0])), _connection))
                        {
                            for (int i = 2; i < args.Count; i++)
                            {
                                var a = Regex.Match(args[i].Trim(), @"^(?:@(\w+)\s*=\s*)?(.+)$", RegexOptions.Singleline);
                                cmd._inner.Parameters.Add(new SqliteParameter("@" + (a.Groups[1].Success ? a.Groups[1].Value : names[i - 2]), Evaluate(a.Groups[2].Value) ?? DBNull.Value));
                            }
                            if (results == null) rows += Math.Max(0, cmd.ExecuteNonQuery());
                            else
                                using (var r = cmd.ExecuteReader())
                                    do
                                    {
                                        if (r.FieldCount > 0) results.Add(BufferAny(r));
                                    } while (r.NextResult());
                        }
                    }
                    else if (TSqlProcedures.TryParseExec(_connection, st.Sql, Evaluate, out var proc, out var values, out var outputs))
                    {
                        using (var cmd = ProcedureCommand(proc, values))
                        {
                            if (results == null) rows += Math.Max(0, cmd.ExecuteNonQuery());
                            else
                                using (var r = cmd.ExecuteReader())
                                    do
                                    {
                                        if (r.FieldCount > 0) results.Add(BufferAny(r));
                                    } while (r.NextResult());
                            // EXEC p …, @v OUTPUT: the batch variable takes the value the procedure left in its parameter
                            foreach (var (parameter, variable) in outputs)
                                foreach (SqliteParameter q in cmd._inner.Parameters)
                                    if (string.Equals(q.ParameterName.TrimStart('@'), parameter, StringComparison.OrdinalIgnoreCase)) SetVariableValue(variable, q.Value is DBNull ? null : q.Value);
                        }
                    }
                    else if (st.IsQuery && results != null)
                    {
                        using (var r = new TSqlDataReader(Prepared(st.Sql).ExecuteReader()))
                            results.Add(Buffer(r));
                    }
                    else
                    {
                        int n = Prepared(st.Sql).ExecuteNonQuery();
                        if (n > 0) rows += n;
                    }
                }
            }
            return false;
        }

        /// <summary>SELECT @a = x, @b = y [FROM …]: the variables take the values of the last row (none: unchanged).</summary>
        private void SelectIntoVariables(string sql)
        {
            var body = sql.Substring(6);
            int from = -1, depth = 0;
            for (int i = 0; i < body.Length && from < 0; i++)
            {
                if (body[i] == '(') depth++;
                else if (body[i] == ')') depth--;
                else if (depth == 0 && (i == 0 || !char.IsLetterOrDigit(body[i - 1])) && TSqlTranslator.IsWord(body, i, "FROM")) from = i;
            }
            var list = from < 0 ? body : body.Substring(0, from);
            var names = new List<string>();
            var exprs = new List<string>();
            foreach (var item in TSqlProcedures.SplitTop(list))
            {
                var a = Assignment.Match(item);
                names.Add(a.Groups[1].Value);
                exprs.Add(a.Groups[2].Value);
            }
            using (var r = Prepared("SELECT " + string.Join(", ", exprs) + (from < 0 ? "" : " " + body.Substring(from))).ExecuteReader())
            {
                object[] last = null;
                while (r.Read())
                {
                    last = new object[r.FieldCount];
                    r.GetValues(last);
                }
                if (last != null)
                    for (int i = 0; i < names.Count; i++) SetVariableValue(names[i], last[i]);
            }
        }

        private static DataTable BufferAny(DbDataReader r)
        {
            var table = new DataTable();
            // A repeated column name gets the suffix _ plus its index, so it can be added to the
            // DataTable. SqlDataReader returns each name as the query gives it, duplicates
            // included.
            for (int i = 0; i < r.FieldCount; i++) table.Columns.Add(r.GetName(i) + (table.Columns.Contains(r.GetName(i)) ? "_" + i : ""), typeof(object));
            while (r.Read())
            {
                var values = new object[r.FieldCount];
                r.GetValues(values);
                table.Rows.Add(values);
            }
            return table;
        }

        private static DataTable Buffer(TSqlDataReader r)
        {
            var table = new DataTable();
            var rows = new List<object[]>();
            while (r.Read())
            {
                var values = new object[r.FieldCount];
                r.GetValues(values);
                rows.Add(values);
            }
            for (int i = 0; i < r.FieldCount; i++)
            {
                var name = r.GetName(i);
                while (table.Columns.Contains(name)) name += "_";
                table.Columns.Add(name, rows.Count > 0 ? r.GetFieldType(i) : typeof(object));
            }
            foreach (var v in rows) table.Rows.Add(v);
            return table;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) _inner.Dispose();
            base.Dispose(disposing);
        }
    }

    /// <summary>A parameter that may also be OUTPUT / InputOutput / ReturnValue (SQLite knows input parameters only).</summary>
    public class TSqlParameter : SqliteParameter
    {
        private ParameterDirection _direction = ParameterDirection.Input;

        public TSqlParameter() { }

        public TSqlParameter(string name, object value) : base(name, value) { }

        public override ParameterDirection Direction
        {
            get => _direction;
            set => _direction = value;
        }
    }
}
