// Stand-in for Microsoft DAO's Database: an Access database (here a SQLite file). Execute runs a statement,
// OpenRecordset reads a query into a Recordset, TableDefs(name) is the table of that name (an error when missing).
using System;
using Microsoft.Data.Sqlite;

namespace DAO
{
    public class Database : IDisposable
    {
        static Database() { SQLitePCL.Batteries.Init(); }

        internal SqliteConnection Connection { get; }

        public Database(string name)
        {
            Name = name;
            Connection = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = name }.ToString());
            Connection.Open();
        }

        public string Name { get; }

        public TableDefs TableDefs => new TableDefs(this);

        public void Execute(string query, object options = null)
        {
            using (var cmd = Connection.CreateCommand())
            {
                cmd.CommandText = JetSql.ToSqlite(query);
                cmd.ExecuteNonQuery();
            }
        }

        public Recordset OpenRecordset(string name, object type = null, object options = null, object lockEdit = null) => new Recordset(this, name);

        public void Close() => Connection.Close();
        public void Dispose() => Close();
    }
}
