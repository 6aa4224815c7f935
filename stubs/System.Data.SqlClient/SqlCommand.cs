// Stand-in for System.Data.SqlClient.SqlCommand (package System.Data.SqlClient): runs T-SQL through the SQL Server
// stand-in's TSqlCommand. Adds for the server side the sync objects of 117/sql that SQLite cannot run (SyncRoutines):
// the procedure abaProcSyncDefinitionGetInsertsValues and the CROSS APPLY of the index function.
using System.Data.Common;
using SqlServerStandIn;

namespace System.Data.SqlClient
{
    public sealed class SqlCommand : DbCommand
    {
        private readonly TSqlCommand _inner;
        private SqlConnection _connection;

        public SqlCommand() : this(null, null) { }

        public SqlCommand(string commandText, SqlConnection connection = null)
        {
            _inner = new TSqlCommand();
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
            set => _connection = (SqlConnection)value;
        }
        protected override DbParameterCollection DbParameterCollection => _inner.Parameters;
        protected override DbTransaction DbTransaction { get => _inner.Transaction; set => _inner.Transaction = value; }
        /// <summary>
        /// Cancel and Prepare do nothing in this stub, unlike SqlClient, whose Cancel tries to stop
        /// a running command.
        /// </summary>
        public override void Cancel() { }
        public override void Prepare() { }
        protected override DbParameter CreateDbParameter() => _inner.CreateParameter();

        private void Ready()
        {
            if (_connection == null) throw new InvalidOperationException("Connection property has not been initialized.");
            _inner.Connection = _connection.StandIn;
            _inner.CommandType = CommandType;
            var text = CommandText ?? "";
            // Unlike SqlClient, which calls the procedure on the server, this stub runs generated
            // SQL for any stored-procedure call whose name ends in the sync procedure's name. That
            // SQL is built from the appId, tableName, tableJoin and filter parameters, and a
            // missing appId becomes 0.
            if (CommandType == CommandType.StoredProcedure && text.Trim().EndsWith(SyncRoutines.InsertsValuesProcedure, StringComparison.OrdinalIgnoreCase))
            {
                _inner.CommandType = CommandType.Text;
                _inner.CommandText = SyncRoutines.InsertsValuesSql(SqlConnection.GetDatabaseFile(_connection.ConnectionString),
                    Convert.ToInt32(Value("appId")), Convert.ToString(Value("tableName")), Convert.ToString(Value("tableJoin")), Convert.ToString(Value("filter")));
                return;
            }
            if (CommandType != CommandType.Text)
            {
                _inner.CommandText = text;
                return;
            }
            _inner.CommandText = SyncRoutines.RewriteApply(text);
        }

        private object Value(string name)
        {
            foreach (DbParameter p in _inner.Parameters)
            {
                if (string.Equals(p.ParameterName.TrimStart('@', '$', ':'), name, StringComparison.OrdinalIgnoreCase))
                    return p.Value == DBNull.Value ? null : p.Value;
            }
            return null;
        }

        public override int ExecuteNonQuery()
        {
            Ready();
            return _inner.ExecuteNonQuery();
        }

        public override object ExecuteScalar()
        {
            Ready();
            return _inner.ExecuteScalar();
        }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            Ready();
            return _inner.ExecuteReader(behavior);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) _inner.Dispose();
            base.Dispose(disposing);
        }
    }
}
