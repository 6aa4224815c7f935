// Stand-in for the Renlarex host: the settings of a device's connection (Renlarex.OfficeLine.Data.ConnectionSettings):
// the database file and NoTimeout (lifts the command timeout for long updates; SQLite commands have none).
namespace Renlarex.OfficeLine.Data
{
    public class ConnectionSettings
    {
        public ConnectionSettings(string databaseFile) { DatabaseFile = databaseFile; }

        public string DatabaseFile { get; }
        public bool NoTimeout { get; set; }

        public override string ToString() => DatabaseFile;
    }
}
