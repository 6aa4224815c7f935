/*
 * Holds connection settings and turns them into a SQLite file path, a connection string or an
 * unopened IDbConnection for the chosen engine; unless set, Name is derived from Database and
 * ManId and names the SQLite file.
 */
using System;
using System.Data;
using System.IO;

using Microsoft.Data.Sqlite;
using System.Data.SqlClient;

namespace belnetor.Extensions.Data
{
    public class DataConnection

    {
        private string _name;

        /// <summary>
        /// Example: database "Sales" and id 3 give "sales_3"; a null database throws from ToLower.
        /// </summary>
        public static string GetConnectionId(string database, short manId)
        {
            return string.Format("{0}_{1}", database.ToLower(), manId);
        }

        public string Token { get; set; }

        public string Name
        {
            get
            {
                // Computed once and stored, so changing Database or ManId afterwards does not
                // change a Name already read; a blank assigned value is replaced the same way.
                if (string.IsNullOrWhiteSpace(_name))
                    _name = GetConnectionId(Database, ManId);

                return _name;
            }

            set => _name = value;
        }

        public string Description { get; set; }

        public string Server { get; set; }

        public string Database { get; set; }

        public string User { get; set; }

        public string Password { get; set; }

        public short ManId { get; set; }

        public string OLDatabase { get; set; }

        public string OLUser { get; set; }

        public string OLPassword { get; set; }

        public string Path { get; set; }

        #region Calculated Properties

        public bool OLConnectionDefined
        {
            get
            {
                // OLPassword is not part of the check, so it may be blank.
                return !string.IsNullOrWhiteSpace(OLDatabase) && !string.IsNullOrWhiteSpace(OLUser);
            }
        }

        #endregion Calculated Properties

        #region methods

        public string GetDatabaseFullFilePath(DatabaseEngine engine = DatabaseEngine.Sqlite, bool? onlineMode = null)
        {
            // Example: Path "/data", Name "sales_3" and onlineMode true give
            // "/data/sales_3_online.db"; null gives "/data/sales_3.db".
            string osuffix = onlineMode == null ? "" : ((bool)onlineMode ? "_online" : "_offline");

            if (engine == DatabaseEngine.Sqlite)
                return System.IO.Path.Combine(Path, Name) + osuffix + ".db";

            throw new NotImplementedException();
        }

        public string ConnectionString(DatabaseEngine engine, bool? onlineMode)
        {
            if (engine == DatabaseEngine.Sqlite)
                return "Data Source=" + GetDatabaseFullFilePath(engine, onlineMode);

            // Null settings become empty strings before they reach the builder.
            if (engine == DatabaseEngine.SqlServer)
                return new SqlConnectionStringBuilder { DataSource = Server ?? "", InitialCatalog = Database ?? "", UserID = User ?? "", Password = Password ?? "" }.ConnectionString;

            throw new NotImplementedException();
        }

        /// <summary>
        /// The connection is returned closed; the caller opens and disposes it.
        /// </summary>
        public IDbConnection GetDbConnection(DatabaseEngine engine, bool? onlinemode = null)
        {
            if (engine == DatabaseEngine.Sqlite)
                return new SqliteConnection(ConnectionString(engine, onlinemode));

            if (engine == DatabaseEngine.SqlServer)
                return new SqlConnection(ConnectionString(engine, onlinemode));

            throw new NotSupportedException();
        }

        #endregion methods
    }
}
