using System.Data;
using belnetor.Data.Configuration;

namespace belnetor.Shared.Configuration
{
    /// <summary>
    /// Settings rows of abaSysConfig in the global database, as the Sage-side code names them; the
    /// reading and writing is belnetor.Data.Configuration.ConfigurationsData's.
    /// </summary>
    public class ConfigDataDb
    {
        public ConfigItem Get(IDbConnection conn, string tree, string token, string property) => ConfigurationsData.Get(conn, tree, token, property);

        public void Save(IDbConnection conn, ConfigItem item) => ConfigurationsData.Save(conn, item);
    }
}
