// Stand-in for System.Data.SqlClient.SqlConnectionStringBuilder (package System.Data.SqlClient):
// the keys the project sets (Data Source/Server, Initial Catalog/Database, User ID, Password).
using System.Data.Common;

namespace System.Data.SqlClient
{
    public sealed class SqlConnectionStringBuilder : DbConnectionStringBuilder
    {
        public SqlConnectionStringBuilder() { }

        public SqlConnectionStringBuilder(string connectionString)
        {
            ConnectionString = connectionString;
        }

        public string DataSource
        {
            get => Get("Data Source", "Server", "Address", "Addr");
            set => Set("Data Source", value, "Server", "Address", "Addr");
        }

        public string InitialCatalog
        {
            get => Get("Initial Catalog", "Database");
            set => Set("Initial Catalog", value, "Database");
        }

        public string UserID
        {
            get => Get("User ID", "User Id", "UID", "User");
            set => Set("User ID", value, "UID", "User");
        }

        public string Password
        {
            get => Get("Password", "PWD");
            set => Set("Password", value, "PWD");
        }

        // DbConnectionStringBuilder compares keys without case and keeps spaces inside them;
        // a key given with spaces around '=' arrives trimmed.
        private string Get(params string[] keys)
        {
            foreach (var key in keys)
            {
                if (TryGetValue(key, out object value) && value != null)
                    return value.ToString().Trim();
            }
            return "";
        }

        private void Set(string key, string value, params string[] synonyms)
        {
            foreach (var s in synonyms)
                Remove(s);
            this[key] = value ?? "";
        }
    }
}
