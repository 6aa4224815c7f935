// Stand-in for Microsoft SQL Server: a DbConnection on a SQLite file that accepts the project's T-SQL.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn
{
    public sealed class TSqlConnection : DbConnection
    {
        private static readonly object InitLock = new object();
        private static bool _initialized;
        private readonly SqliteConnection _inner;
        private TSqlTransaction _transaction;

        /// <summary>connectionString: a SQLite connection string ("Data Source=file.db") or a plain file path.</summary>
        public TSqlConnection(string connectionString)
        {
            Init();
            _inner = new SqliteConnection(ToSqlite(connectionString));
        }

        public TSqlConnection() : this("Data Source=:memory:") { }

        public static void Init()
        {
            lock (InitLock)
            {
                if (_initialized) return;
                SQLitePCL.Batteries_V2.Init();
                _initialized = true;
            }
        }

        private static string ToSqlite(string cs)
        {
            if (string.IsNullOrEmpty(cs)) return "";
            var b = new SqliteConnectionStringBuilder(cs.Contains("=") ? cs : "Data Source=" + cs);
            // without pooling a closed connection releases the file (and the WAL is written back) as on a server
            if (!cs.Contains("Pooling")) b.Pooling = false;
            return b.ToString();
        }

        public SqliteConnection Inner => _inner;
        internal SqliteTransaction InnerTransaction => _transaction?.Inner;

        public override string ConnectionString
        {
            get => _inner.ConnectionString;
            set => _inner.ConnectionString = ToSqlite(value);
        }
        public override string Database => _inner.Database;
        public override string DataSource => _inner.DataSource;
        public override string ServerVersion => "SQLite " + _inner.ServerVersion;
        public override ConnectionState State => _inner.State;
        public override void ChangeDatabase(string databaseName) { }

        public override void Open()
        {
            _inner.Open();
            _inner.DefaultTimeout = 60;
            // SQL Server's default collation (Latin1_General_CI_AS) compares text without case, umlauts too: the char columns and
            // text functions carry NOCASE (TSqlTranslator), which compares so; what is stored keeps its case
            _inner.CreateCollation("NOCASE", CompareText);
            using (var cmd = _inner.CreateCommand())
            {
                cmd.CommandText = "PRAGMA journal_mode=WAL; PRAGMA busy_timeout=60000; "
                                  + "CREATE TABLE IF NOT EXISTS __dbts (v INTEGER NOT NULL); INSERT INTO __dbts SELECT 1000 WHERE NOT EXISTS (SELECT 1 FROM __dbts); "
                                  + "CREATE TABLE IF NOT EXISTS __procedure_parameters (object_id INTEGER, procedure_name TEXT COLLATE NOCASE, name TEXT, parameter_id INTEGER); "
                                  // sys.database_principals / sys.database_role_members: the users and roles a seed gives
                                  + "CREATE TABLE IF NOT EXISTS __database_principals (principal_id INTEGER PRIMARY KEY, name TEXT NOT NULL COLLATE NOCASE, type TEXT NOT NULL DEFAULT 'S', is_fixed_role INTEGER NOT NULL DEFAULT 0); "
                                  + "CREATE TABLE IF NOT EXISTS __database_role_members (role_principal_id INTEGER NOT NULL, member_principal_id INTEGER NOT NULL);";
                cmd.ExecuteNonQuery();
            }
            SqlServerFunctions.Register(_inner);
            LoadFunctions();
        }

        /// <summary>Characters compared lower-cased (ASCII orders as SQLite's NOCASE, so its indexes stay in order).</summary>
        private static int CompareText(string a, string b)
        {
            for (int i = 0; i < a.Length && i < b.Length; i++)
            {
                int d = char.ToLowerInvariant(a[i]) - char.ToLowerInvariant(b[i]);
                if (d != 0) return d;
            }
            return a.Length - b.Length;
        }

        /// <summary>Inline table functions of the file, by name.</summary>
        internal Dictionary<string, TSqlProcedure> TableFunctions { get; } = new Dictionary<string, TSqlProcedure>(StringComparer.OrdinalIgnoreCase);

        /// <summary>Registers the file's scalar T-SQL functions with SQLite and notes its table functions.</summary>
        internal void LoadFunctions()
        {
            TableFunctions.Clear();
            foreach (var fn in TSqlProcedures.LoadFunctions(this))
            {
                if (fn.IsTable)
                {
                    TableFunctions[fn.Name] = fn;
                    continue;
                }
                var f = fn;
                _inner.CreateFunction(f.Name, (object[] args) => SqlServerFunctions.ToSqlite(CallFunction(f, args)), false);
            }
        }

        private object CallFunction(TSqlProcedure fn, object[] args)
        {
            using (var cmd = new TSqlCommand(fn.Body, this))
            {
                for (int i = 0; i < fn.Parameters.Count; i++)
                    cmd.Parameters.Add(new SqliteParameter("@" + fn.Parameters[i].Name, i < args.Length && args[i] != null ? args[i] : DBNull.Value));
                cmd.ExecuteNonQuery();
                return cmd.ReturnValue;
            }
        }

        public override void Close()
        {
            _transaction = null;
            _inner.Close();
        }

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel)
        {
            // SQLite knows Serializable and ReadUncommitted (shared cache only); any other level runs as Serializable.
            var level = isolationLevel == IsolationLevel.ReadUncommitted ? IsolationLevel.ReadUncommitted : IsolationLevel.Serializable;
            _transaction = new TSqlTransaction(this, _inner.BeginTransaction(level));
            return _transaction;
        }

        internal void TransactionEnded(TSqlTransaction t)
        {
            if (_transaction == t) _transaction = null;
        }

        protected override DbCommand CreateDbCommand() => new TSqlCommand { Connection = this };

        /// <summary>Registers a scalar SQL function (e.g. a database function the schema scripts would create).</summary>
        public void RegisterFunction(string name, Func<object[], object> function)
        {
            _inner.CreateFunction(name, (object[] args) => SqlServerFunctions.ToSqlite(function(args)), false);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) _inner.Dispose();
            base.Dispose(disposing);
        }

        public override string ToString() => string.Format(CultureInfo.InvariantCulture, "TSqlConnection({0})", _inner.DataSource);
    }

    public sealed class TSqlTransaction : DbTransaction
    {
        private readonly TSqlConnection _connection;
        internal SqliteTransaction Inner { get; }

        internal TSqlTransaction(TSqlConnection connection, SqliteTransaction inner)
        {
            _connection = connection;
            Inner = inner;
        }

        protected override DbConnection DbConnection => _connection;
        public override IsolationLevel IsolationLevel => Inner.IsolationLevel;
        public override void Commit() { Inner.Commit(); _connection.TransactionEnded(this); }
        public override void Rollback() { Inner.Rollback(); _connection.TransactionEnded(this); }
        protected override void Dispose(bool disposing)
        {
            if (disposing) { Inner.Dispose(); _connection.TransactionEnded(this); }
            base.Dispose(disposing);
        }
    }
}
