// Stand-in for the Renlarex host: the company database device (GenericDevice / MainDevice) and its generic
// connection, commands, readers and lookups. The database is a SQLite file reached through the SQL Server
// stand-in (stubs/SqlServer), so the project's T-SQL runs unchanged.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.Linq;
using System.Text;
using SqlServerStandIn;

namespace Renlarex.OfficeLine.Data
{
    [Flags]
    public enum GenericReaderBehaviour
    {
        Default = 0,
        SingleRow = 1,
        SingleResult = 2,
        CloseConnection = 4,
        ExecuteCommand = 8,
        Firehose = 16,
        Keyset = 32,
        NoLocking = 64,
        NoLocks = 128,
        NonTransactional = 256,
        ReadUncommited = 512
    }

    /// <summary>The ADO.NET side of a device: the real connection and its open transaction.</summary>
    public class ConnectionAdoNet
    {
        private readonly GenericConnection _owner;
        internal ConnectionAdoNet(GenericConnection owner) { _owner = owner; }

        public IDbConnection RealConnection => _owner.Connection;
        public IDbTransaction RealTransaction => _owner.Transaction;

        /// <summary>A new open connection on the same database (outside the device's transaction). While the device holds
        /// a write transaction SQLite admits no second writer: the clone then works on the device's connection (what it
        /// writes, e.g. a counter drawn by GetTanClonedConnection, ends with that transaction), and closing it leaves that open.</summary>
        public IDbConnection CloneRealConnection()
        {
            if (_owner.Transaction != null) return new SharedConnection(_owner.Connection);
            var c = new TSqlConnection(_owner.Connection.ConnectionString);
            c.Open();
            return c;
        }

        private sealed class SharedConnection : IDbConnection
        {
            private readonly IDbConnection _inner;
            public SharedConnection(IDbConnection inner) { _inner = inner; }
            public string ConnectionString { get => _inner.ConnectionString; set { } }
            public int ConnectionTimeout => _inner.ConnectionTimeout;
            public string Database => _inner.Database;
            public ConnectionState State => _inner.State;
            public IDbTransaction BeginTransaction() => _inner.BeginTransaction();
            public IDbTransaction BeginTransaction(IsolationLevel il) => _inner.BeginTransaction(il);
            public void ChangeDatabase(string databaseName) { }
            public void Close() { }
            public IDbCommand CreateCommand() => _inner.CreateCommand();
            public void Open() { }
            public void Dispose() { }
        }
    }

    public class GenericDevice : IDisposable
    {
        public GenericDevice(string databaseFile, string userName)
        {
            DatabaseFile = databaseFile;
            UserName = userName;
            GenericConnection = new GenericConnection(databaseFile);
            ConnectionAdoNet = new ConnectionAdoNet(GenericConnection);
        }

        public string DatabaseFile { get; }
        /// <summary>Where the device's data come from (015 reads the database name): the company file's name.</summary>
        public DeviceSourceConfiguration SourceConfiguration => new DeviceSourceConfiguration { DatabaseName = System.IO.Path.GetFileNameWithoutExtension(DatabaseFile ?? string.Empty) };
        public class DeviceSourceConfiguration { public string DatabaseName { get; set; } }
        public string UserName { get; }
        public GenericConnection GenericConnection { get; }
        public ConnectionAdoNet ConnectionAdoNet { get; }
        /// <summary>The real connection and its open transaction, as the device of another host version names them (169).</summary>
        public IDbConnection RealConnection => ConnectionAdoNet.RealConnection;
        public IDbTransaction RealTransaction => ConnectionAdoNet.RealTransaction;
        public GenericLookup Lookup => GenericConnection.Lookup;
        /// <summary>The tables' columns, types and sizes (023).</summary>
        public SchemaInfoProvider SchemaInfoProvider => new SchemaInfoProvider(GenericConnection);
        public int CurrentTransactionLevel => GenericConnection.TransactionLevel;
        public ConnectionSettings ConnectionSettings => GenericConnection.ConnectionSettings;
        private Renlarex.OfficeLine.Data.Entities.Main.MainEntities _entities;
        /// <summary>The entity layer: typed rows of the company tables.</summary>
        public Renlarex.OfficeLine.Data.Entities.Main.MainEntities Entities => _entities ?? (_entities = new Renlarex.OfficeLine.Data.Entities.Main.MainEntities(this));

        /// <summary>
        /// The host sends statements over a second connection while this is set. A SQLite file has a single
        /// writer, so the stand-in keeps using the main connection.
        /// </summary>
        public bool Use2ndConnection { get; set; }

        /// <summary>
        /// Next number ("TAN") of a counter, kept per counter name and company in the host table USysTan.
        /// </summary>
        /// <summary>Saves an entity item read or created through Entities (its own Save).</summary>
        public bool Save(Renlarex.OfficeLine.Data.Entities.EntityItem item) => item.Save();

        /// <summary>How a number is taken (057 passes (short)Immediately as the third GetTan argument: one number, at once).</summary>
        public enum TanMode : short { Immediately = 1 }

        public int GetTan(string name, short manId, int count = 1) => GetTan(GenericConnection.Connection, GenericConnection.Transaction, name, manId, count);

        public static int GetTan(IDbConnection conn, IDbTransaction trans, string name, short manId, int count = 1)
        {
            using (var cmd = conn.CreateCommand())
            {
                cmd.Transaction = trans;
                cmd.CommandText = "UPDATE USysTan SET Wert = Wert + @count WHERE Name = @name AND Mandant = @man; "
                                  + "IF (@@ROWCOUNT = 0) BEGIN INSERT INTO USysTan (Name, Mandant, Wert) VALUES (@name, @man, @count) END; "
                                  + "SELECT Wert FROM USysTan WHERE Name = @name AND Mandant = @man";
                AddParameter(cmd, "count", count);
                AddParameter(cmd, "name", name);
                AddParameter(cmd, "man", manId);
                // the first number of the reserved block
                return Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture) - count + 1;
            }
        }

        internal static void AddParameter(IDbCommand cmd, string name, object value)
        {
            var p = cmd.CreateParameter();
            p.ParameterName = name;
            p.Value = value ?? DBNull.Value;
            cmd.Parameters.Add(p);
        }

        public void Dispose() => GenericConnection.Dispose();
    }

    public interface IGenericCommand
    {
        string CommandText { get; set; }
        void AppendInParameter(string name, Type type, object value);
        /// <summary>A parameter of a declared size (173); the database takes the value as it is.</summary>
        void AppendInParameter(string name, Type type, int size, object value);
        void AppendOutParameter(string name, Type type);
        object GetParameterValue(string name);
        IDbCommand DbCommand { get; }
        int ExecuteNonQuery();
        IGenericReader ExecuteReader();
        object ExecuteScalar();
        /// <summary>The command text with each @parameter replaced by its value as a SQL literal.</summary>
        string DynamicSql { get; }
        /// <summary>What kind of statement the command is (173 marks its inserts); the stand-in runs every kind alike.</summary>
        GenericCommandBehaviour Behaviour { get; set; }
    }

    public interface IGenericReader : IDataReader, IGenericRecord
    {
        bool HasRows { get; }
        object GetValue(string name);
        /// <summary>True when the result has a column of that name.</summary>
        bool Contains(string name);
    }

    public class GenericConnection : IDisposable, IGenericConnection
    {
        private DbTransaction _transaction;
        private int _level;

        public GenericConnection(string databaseFile)
        {
            Connection = new TSqlConnection("Data Source=" + databaseFile);
            Connection.Open();
            Lookup = new GenericLookup(this);
            ConnectionSettings = new ConnectionSettings(databaseFile);
        }

        public TSqlConnection Connection { get; }
        public IDbTransaction Transaction => _transaction;
        public GenericLookup Lookup { get; }
        public ConnectionSettings ConnectionSettings { get; }
        public int TransactionLevel => _level;
        /// <summary>An inner level was rolled back: the outermost commit rolls back instead.</summary>
        public bool PendingRollback { get; private set; }

        public void BeginTransaction()
        {
            if (_level == 0)
            {
                _transaction = Connection.BeginTransaction();
                PendingRollback = false;
            }
            _level++;
        }

        public void CommitTransaction()
        {
            if (_level == 0) return;
            _level--;
            if (_level > 0) return;
            if (PendingRollback) _transaction.Rollback();
            else _transaction.Commit();
            _transaction = null;
            PendingRollback = false;
        }

        public void RollbackTransaction()
        {
            if (_level == 0) return;
            _level--;
            PendingRollback = true;
            if (_level > 0) return;
            _transaction.Rollback();
            _transaction = null;
            PendingRollback = false;
        }

        public IGenericCommand CreateSqlStringCommand(string sql) => new GenericCommand(this, sql);
        public IGenericCommand CreateSqlStringCommand(string sql, bool useTransaction) => new GenericCommand(this, sql);
        public IGenericCommand CreateCommand(string sql) => new GenericCommand(this, sql);
        /// <summary>A command of the kind given: a stored procedure runs by its name.</summary>
        public IGenericCommand CreateCommand(GenericCommandType type, string text, bool useTransaction)
        {
            var cmd = new GenericCommand(this, type == GenericCommandType.StoredProcedure && text.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase) ? text.Substring(4) : text);
            cmd.DbCommand.CommandType = type == GenericCommandType.StoredProcedure ? CommandType.StoredProcedure : CommandType.Text;
            return cmd;
        }

        /// <summary>A command that runs the stored procedure of that name (173, 015).</summary>
        public IGenericCommand CreateStoredProcCommand(string name) => CreateCommand(GenericCommandType.StoredProcedure, name, true);

        internal IDbCommand NewCommand(string sql)
        {
            var cmd = Connection.CreateCommand();
            cmd.CommandText = sql;
            cmd.Transaction = _transaction;
            return cmd;
        }

        public int ExecuteNonQuery(string sql) => NewCommand(sql).ExecuteNonQuery();
        public int ExecuteNonQuery(string sql, bool useTransaction) => ExecuteNonQuery(sql);
        public int ExecuteNonQuery(string sql, bool useTransaction, bool ignoreErrors)
        {
            try { return ExecuteNonQuery(sql); }
            catch (DbException) when (ignoreErrors) { return 0; }
        }
        public int ExecuteNonQuery(IGenericCommand cmd) => cmd.DbCommand.ExecuteNonQuery();
        /// <summary>Runs the statement; a database error is reported in the result's state instead of thrown.</summary>
        public GenericCommandExecuteResult TryExecuteNonQuery(string sql)
        {
            try { return new GenericCommandExecuteResult(true, ExecuteNonQuery(sql), null); }
            catch (DbException ex) { return new GenericCommandExecuteResult(false, 0, ex); }
        }

        public IGenericReader ExecuteReader(string sql) => new GenericReader(NewCommand(sql).ExecuteReader());
        public IGenericReader ExecuteReader(string sql, GenericReaderBehaviour behaviour) => ExecuteReader(sql);
        /// <summary>The form 151 calls (a flag after the statement); reads as ExecuteReader(sql).</summary>
        public IGenericReader ExecuteReader(string sql, bool useTransaction) => ExecuteReader(sql);
        public IGenericReader ExecuteReader(IGenericCommand cmd) => new GenericReader(cmd.DbCommand.ExecuteReader());
        public IGenericReader ExecuteReader(IGenericCommand cmd, GenericReaderBehaviour behaviour) => ExecuteReader(cmd);

        public object ExecuteScalar(string sql) => NewCommand(sql).ExecuteScalar();
        public object ExecuteScalar(IGenericCommand cmd) => cmd.DbCommand.ExecuteScalar();

        /// <summary>A recordset over the rows of the query, positioned on the first row.</summary>
        public IGenericRecordset OpenRecordset(string sql) => new GenericRecordset(this, NewCommand(sql));
        public IGenericRecordset OpenRecordset(string sql, bool readOnly) => OpenRecordset(sql);

        public void Dispose()
        {
            if (_transaction != null) { _transaction.Rollback(); _transaction = null; _level = 0; }
            Connection.Dispose();
        }
    }

    internal sealed class GenericCommand : IGenericCommand
    {
        private readonly GenericConnection _conn;
        private readonly IDbCommand _cmd;

        public GenericCommand(GenericConnection conn, string sql)
        {
            _conn = conn;
            _cmd = conn.NewCommand(sql);
        }

        public string CommandText { get => _cmd.CommandText; set => _cmd.CommandText = value; }
        public GenericCommandBehaviour Behaviour { get; set; }

        public IDbCommand DbCommand
        {
            get
            {
                _cmd.Transaction = _conn.Transaction;
                return _cmd;
            }
        }

        public void AppendInParameter(string name, Type type, object value) => GenericDevice.AddParameter(_cmd, name.TrimStart('@'), value);
        public void AppendInParameter(string name, Type type, int size, object value) => AppendInParameter(name, type, value);

        public void AppendOutParameter(string name, Type type)
        {
            GenericDevice.AddParameter(_cmd, name.TrimStart('@'), null);
            ((IDataParameter)_cmd.Parameters[_cmd.Parameters.Count - 1]).Direction = ParameterDirection.Output;
        }

        public object GetParameterValue(string name)
        {
            foreach (IDataParameter p in _cmd.Parameters)
                if (string.Equals(p.ParameterName.TrimStart('@'), name.TrimStart('@'), StringComparison.OrdinalIgnoreCase)) return p.Value;
            return null;
        }

        public int ExecuteNonQuery() => DbCommand.ExecuteNonQuery();
        public IGenericReader ExecuteReader() => new GenericReader(DbCommand.ExecuteReader());
        public object ExecuteScalar() => DbCommand.ExecuteScalar();

        public string DynamicSql
        {
            get
            {
                var sql = _cmd.CommandText;
                var ps = new List<IDataParameter>();
                foreach (IDataParameter p in _cmd.Parameters) ps.Add(p);
                // longest names first, so @Mandant does not eat into @MandantNeu
                foreach (var p in ps.OrderByDescending(x => x.ParameterName.Length))
                    sql = System.Text.RegularExpressions.Regex.Replace(sql, "@" + p.ParameterName.TrimStart('@') + "\\b", m => SqlLiteral(p.Value), System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                return sql;
            }
        }

        internal static string SqlLiteral(object v)
        {
            if (v == null || v is DBNull) return "NULL";
            if (v is string s) return "'" + s.Replace("'", "''") + "'";
            if (v is DateTime d) return "'" + d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'";
            if (v is bool b) return b ? "-1" : "0";
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }
    }

    internal sealed class GenericReader : IGenericReader
    {
        private readonly IDataReader _reader;
        public GenericReader(IDataReader reader) { _reader = reader; }
        public bool HasRows => !(_reader is DbDataReader d) || d.HasRows;
        private object V(string name) => _reader[name];
        public bool IsDBNull(string name) => Renlarex.Core.Tools.ConversionHelper.IsNullValue(V(name));
        public string GetString(string name) => Renlarex.Core.Tools.ConversionHelper.ToString(V(name));
        public short GetInt16(string name) => Renlarex.Core.Tools.ConversionHelper.ToInt16(V(name));
        public int GetInt32(string name) => Renlarex.Core.Tools.ConversionHelper.ToInt32(V(name));
        public decimal GetDecimal(string name) => Renlarex.Core.Tools.ConversionHelper.ToDecimal(V(name));
        public double GetDouble(string name) => Renlarex.Core.Tools.ConversionHelper.ToDouble(V(name));
        public DateTime GetDateTime(string name) => Renlarex.Core.Tools.ConversionHelper.ToDateTime(V(name));
        public bool GetBoolean(string name) => Renlarex.Core.Tools.ConversionHelper.ToBoolean(V(name));
        public bool GetDBBoolean(string name) => Renlarex.Core.Tools.ConversionHelper.ToBoolean(V(name));
        public DateTime? GetNullableDateTime(string name) { var v = V(name); return Renlarex.Core.Tools.ConversionHelper.IsNullValue(v) ? (DateTime?)null : Renlarex.Core.Tools.ConversionHelper.ToDateTime(v); }
        public decimal? GetNullableDecimal(string name) { var v = V(name); return Renlarex.Core.Tools.ConversionHelper.IsNullValue(v) ? (decimal?)null : Renlarex.Core.Tools.ConversionHelper.ToDecimal(v); }
        public long GetInt64(string name) => Renlarex.Core.Tools.ConversionHelper.ToInt64(V(name));
        public int? GetNullableInt32(string name) { var v = V(name); return Renlarex.Core.Tools.ConversionHelper.IsNullValue(v) ? (int?)null : Renlarex.Core.Tools.ConversionHelper.ToInt32(v); }
        public bool? GetNullableDBBoolean(string name) { var v = V(name); return Renlarex.Core.Tools.ConversionHelper.IsNullValue(v) ? (bool?)null : Renlarex.Core.Tools.ConversionHelper.ToBoolean(v); }
        public object this[int i] => _reader[i];
        public object this[string name] => _reader[name];
        public int Depth => _reader.Depth;
        public bool IsClosed => _reader.IsClosed;
        public int RecordsAffected => _reader.RecordsAffected;
        public int FieldCount => _reader.FieldCount;
        public void Close() => _reader.Close();
        public void Dispose() => _reader.Dispose();
        public bool GetBoolean(int i) => Renlarex.Core.Tools.ConversionHelper.ToBoolean(_reader.GetValue(i));
        public byte GetByte(int i) => _reader.GetByte(i);
        public long GetBytes(int i, long fieldOffset, byte[] buffer, int bufferoffset, int length) => _reader.GetBytes(i, fieldOffset, buffer, bufferoffset, length);
        public char GetChar(int i) => _reader.GetChar(i);
        public long GetChars(int i, long fieldoffset, char[] buffer, int bufferoffset, int length) => _reader.GetChars(i, fieldoffset, buffer, bufferoffset, length);
        public IDataReader GetData(int i) => _reader.GetData(i);
        public string GetDataTypeName(int i) => _reader.GetDataTypeName(i);
        public DateTime GetDateTime(int i) => _reader.GetDateTime(i);
        public decimal GetDecimal(int i) => _reader.GetDecimal(i);
        public double GetDouble(int i) => _reader.GetDouble(i);
        public Type GetFieldType(int i) => _reader.GetFieldType(i);
        public float GetFloat(int i) => _reader.GetFloat(i);
        public Guid GetGuid(int i) => _reader.GetGuid(i);
        public short GetInt16(int i) => _reader.GetInt16(i);
        public int GetInt32(int i) => _reader.GetInt32(i);
        public long GetInt64(int i) => _reader.GetInt64(i);
        public string GetName(int i) => _reader.GetName(i);
        public int GetOrdinal(string name) => _reader.GetOrdinal(name);
        public DataTable GetSchemaTable() => _reader.GetSchemaTable();
        public string GetString(int i) => _reader.GetString(i);
        public object GetValue(int i) => _reader.GetValue(i);
        public object GetValue(string name) => _reader[name];
        public bool Contains(string name) { for (int i = 0; i < _reader.FieldCount; i++) if (string.Equals(_reader.GetName(i), name, StringComparison.OrdinalIgnoreCase)) return true; return false; }
        public int GetValues(object[] values) => _reader.GetValues(values);
        public bool IsDBNull(int i) => _reader.IsDBNull(i);
        public bool NextResult() => _reader.NextResult();
        public bool Read() => _reader.Read();
    }

    /// <summary>Single-value lookups: SELECT field FROM table WHERE clause.</summary>
    public class GenericLookup
    {
        private readonly GenericConnection _conn;
        internal GenericLookup(GenericConnection conn) { _conn = conn; }

        private static string Sql(string select, string table, string where)
        {
            var sb = new StringBuilder("SELECT TOP 1 ").Append(select).Append(" FROM ").Append(table);
            if (!string.IsNullOrWhiteSpace(where)) sb.Append(" WHERE ").Append(where);
            return sb.ToString();
        }

        public object GetValue(string field, string table, string where)
        {
            var v = _conn.NewCommand(Sql(field, table, where)).ExecuteScalar();
            return v is DBNull ? null : v;
        }

        /// <summary>The value, or <paramref name="defaultValue"/> when there is no row or it is NULL.</summary>
        public object GetValue(string field, string table, string where, object defaultValue) => GetValue(field, table, where) ?? defaultValue;

        public bool RowExists(string field, string table, string where) => _conn.NewCommand(Sql(field, table, where)).ExecuteScalar() != null;

        public int RowCount(string table, string where) => RowCount("*", table, where);
        /// <summary>All rows of the table (015 counts its colours).</summary>
        public int RowCount(string table) => RowCount("*", table, string.Empty);
        public int RowCount(string field, string table, string where)
        {
            var sb = new StringBuilder("SELECT COUNT(").Append(string.IsNullOrWhiteSpace(field) ? "*" : field).Append(") FROM ").Append(table);
            if (!string.IsNullOrWhiteSpace(where)) sb.Append(" WHERE ").Append(where);
            return Convert.ToInt32(_conn.NewCommand(sb.ToString()).ExecuteScalar(), CultureInfo.InvariantCulture);
        }

        public string GetString(string field, string table, string where) => Renlarex.Core.Tools.ConversionHelper.ToString(GetValue(field, table, where));
        public int GetInt32(string field, string table, string where) => Renlarex.Core.Tools.ConversionHelper.ToInt32(GetValue(field, table, where));
        public short GetInt16(string field, string table, string where) => Renlarex.Core.Tools.ConversionHelper.ToInt16(GetValue(field, table, where));
        public bool GetBoolean(string field, string table, string where) => Renlarex.Core.Tools.ConversionHelper.ToBoolean(GetValue(field, table, where));
        public decimal GetDecimal(string field, string table, string where) => Renlarex.Core.Tools.ConversionHelper.ToDecimal(GetValue(field, table, where));
        public DateTime GetDateTime(string field, string table, string where) => Renlarex.Core.Tools.ConversionHelper.ToDateTime(GetValue(field, table, where));

        // With a default: the value when no row (or NULL) is found.
        public string GetString(string field, string table, string where, string defaultValue) => Renlarex.Core.Tools.ConversionHelper.ToString(GetValue(field, table, where) ?? defaultValue);
        public int GetInt32(string field, string table, string where, int defaultValue) => Renlarex.Core.Tools.ConversionHelper.ToInt32(GetValue(field, table, where) ?? defaultValue);
        public short GetInt16(string field, string table, string where, short defaultValue) => Renlarex.Core.Tools.ConversionHelper.ToInt16(GetValue(field, table, where) ?? defaultValue);
        public bool GetBoolean(string field, string table, string where, bool defaultValue) => Renlarex.Core.Tools.ConversionHelper.ToBoolean(GetValue(field, table, where) ?? defaultValue);
        public decimal GetDecimal(string field, string table, string where, decimal defaultValue) => Renlarex.Core.Tools.ConversionHelper.ToDecimal(GetValue(field, table, where) ?? defaultValue);
        public DateTime GetDateTime(string field, string table, string where, DateTime defaultValue) => Renlarex.Core.Tools.ConversionHelper.ToDateTime(GetValue(field, table, where) ?? defaultValue);

        /// <summary>SELECT MAX(field) FROM table WHERE where, as the column's value (an integer column as int); DBNull
        /// when nothing matches.</summary>
        public object Max(string field, string table, string where)
        {
            var sb = new StringBuilder("SELECT MAX(").Append(field).Append(") FROM ").Append(table);
            if (!string.IsNullOrWhiteSpace(where)) sb.Append(" WHERE ").Append(where);
            var v = _conn.NewCommand(sb.ToString()).ExecuteScalar();
            return v is long l && l >= int.MinValue && l <= int.MaxValue ? (object)(int)l : v;
        }

        /// <summary>SELECT SUM(field) FROM table WHERE where; 0 when nothing matches.</summary>
        public decimal Sum(string field, string table, string where)
        {
            var sb = new StringBuilder("SELECT SUM(").Append(field).Append(") FROM ").Append(table);
            if (!string.IsNullOrWhiteSpace(where)) sb.Append(" WHERE ").Append(where);
            return Renlarex.Core.Tools.ConversionHelper.ToDecimal(_conn.NewCommand(sb.ToString()).ExecuteScalar());
        }
    }
}
