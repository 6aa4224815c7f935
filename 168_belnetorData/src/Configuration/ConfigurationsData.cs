/*
 * Reads and writes abaSysConfig rows with Dapper on the caller's connection, optionally inside the
 * caller's transaction. Rows map onto ConfigItem by column name. Save is an upsert keyed by Tree,
 * Token and Property.
 */
using System.Collections.Generic;
using System.Data;
using Dapper;

namespace belnetor.Data.Configuration
{
    /// <summary>
    /// Global settings stored in abaSysConfig of the global database.
    /// </summary>
    public static class ConfigurationsData
    {
        public static IEnumerable<ConfigItem> Get(IDbConnection conn, IDbTransaction trans = null)
        {
            // Ordering by the three key columns keeps the rows of one Tree and Token together.
            return conn.Query<ConfigItem>("select Tree, Token, Property, Value from abaSysConfig with (readuncommitted) order by Tree, Token, Property", null, trans);
        }

        /// <summary>
        /// The setting with the given key, or null.
        /// </summary>
        public static ConfigItem Get(IDbConnection conn, string tree, string token, string property, IDbTransaction trans = null)
        {
            // A null property is matched as an empty string, the same way Save stores it, so an
            // item saved with a null Property is found again by a lookup with null.
            return conn.QueryFirstOrDefault<ConfigItem>("select Tree, Token, Property, Value from abaSysConfig with (readuncommitted) where Tree = @tree and Token = @token and Property = @property",
                new { tree, token, property = property ?? "" }, trans);
        }

        public static void Save(IDbConnection conn, ConfigItem item, IDbTransaction trans = null)
        {
            // The update runs first; @@ROWCOUNT 0 means no row has this key, and only then is the
            // row inserted, so one call both creates and overwrites.
            string qry = "update abaSysConfig set Value = @Value where Tree = @Tree and Token = @Token and Property = @Property; if (@@ROWCOUNT = 0) begin insert into abaSysConfig (Tree, Token, Property, Value) values (@Tree, @Token, @Property, @Value) end";
            conn.Execute(qry, new { item.Tree, item.Token, Property = item.Property ?? "", item.Value }, trans);
        }
    }
}
