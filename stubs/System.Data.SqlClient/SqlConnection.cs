// Stand-in for System.Data.SqlClient.SqlConnection (package System.Data.SqlClient): the server name and
// database of a SQL Server connection string pick a SQLite file, which is reached through the T-SQL
// translation of the SQL Server stand-in (stubs/SqlServer, SqlServerStandIn.TSqlConnection).
// File: {folder}/{Database}.db, where folder is the Server value when that is an existing folder, else the
// folder named by the environment variable BELNETOR_SQLSERVER_DATA, else the current folder.
using System.Data.Common;
using System.IO;
using SqlServerStandIn;

namespace System.Data.SqlClient
{
    public sealed class SqlConnection : DbConnection
    {
        public const string DataFolderVariable = "BELNETOR_SQLSERVER_DATA";

        private TSqlConnection _inner;
        private string _connectionString = "";

        public SqlConnection() { }

        public SqlConnection(string connectionString)
        {
            ConnectionString = connectionString;
        }

        public override string ConnectionString
        {
            get => _connectionString;
            set
            {
                if (_inner != null && _inner.State != ConnectionState.Closed)
                    throw new InvalidOperationException("The connection is open.");
                _connectionString = value ?? "";
                _inner?.Dispose();
                _inner = new TSqlConnection("Data Source=" + GetDatabaseFile(_connectionString));
            }
        }

        /// <summary>
        /// The SQLite file that stands for the database of a SQL Server connection string.
        /// </summary>
        public static string GetDatabaseFile(string connectionString)
        {
            var builder = new SqlConnectionStringBuilder(connectionString);
            var database = builder.InitialCatalog;
            if (string.IsNullOrWhiteSpace(database))
                throw new ArgumentException("The connection string names no database.", nameof(connectionString));
            if (database.EndsWith(".db", StringComparison.OrdinalIgnoreCase) && Path.IsPathRooted(database))
                return database;

            var folder = builder.DataSource;
            if (string.IsNullOrWhiteSpace(folder) || !Directory.Exists(folder))
                folder = Environment.GetEnvironmentVariable(DataFolderVariable);
            if (string.IsNullOrWhiteSpace(folder))
                folder = Directory.GetCurrentDirectory();
            return Path.Combine(folder, database.EndsWith(".db", StringComparison.OrdinalIgnoreCase) ? database : database + ".db");
        }

        internal TSqlConnection StandIn => Inner;

        private TSqlConnection Inner => _inner ?? throw new InvalidOperationException("The ConnectionString property has not been initialized.");

        public override string Database => new SqlConnectionStringBuilder(_connectionString).InitialCatalog;
        public override string DataSource => new SqlConnectionStringBuilder(_connectionString).DataSource;
        public override string ServerVersion => Inner.ServerVersion;
        public override ConnectionState State => _inner?.State ?? ConnectionState.Closed;
        public override void ChangeDatabase(string databaseName) => throw new NotSupportedException();
        public override void Open()
        {
            Inner.Open();
            SyncRoutines.Register(Inner, GetDatabaseFile(_connectionString));
        }
        public override void Close() => _inner?.Close();

        // Commands and transactions are the stand-in's own; the project only uses them through
        // IDbConnection/IDbCommand/IDbTransaction (Dapper).
        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) => Inner.BeginTransaction(isolationLevel);

        protected override DbCommand CreateDbCommand() => new SqlCommand(null, this);

        protected override void Dispose(bool disposing)
        {
            if (disposing) _inner?.Dispose();
            base.Dispose(disposing);
        }
    }
}
