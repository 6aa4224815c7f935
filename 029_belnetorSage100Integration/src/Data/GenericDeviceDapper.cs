using System.Collections.Generic;
using System.Data;
using System.Linq;

using belnetor.Shared.Data;

using Dapper;

using Renlarex.OfficeLine.Data;

namespace belnetor.Sage100.Integration.Data
{
    /// <summary>
    /// Dapper on the host device: every statement runs on the device's real connection inside its open
    /// transaction, so it sees and joins the ERP's own unsaved work. Called as extension methods
    /// (man.MainDevice.Query&lt;T&gt;(…)) or statically (GenericDeviceDapper.Query&lt;T&gt;(man.MainDevice, …)).
    /// </summary>
    public static class GenericDeviceDapper
    {
        public static IDbConnection RealConnection(this GenericDevice device) => device.ConnectionAdoNet.RealConnection;

        public static IDbTransaction RealTransaction(this GenericDevice device) => device.ConnectionAdoNet.RealTransaction;

        public static IEnumerable<T> Query<T>(this GenericDevice device, string sql, object param = null, bool buffered = true, int? commandTimeout = null, CommandType? commandType = null)
            => typeof(UserDefinedFieldEntityBase).IsAssignableFrom(typeof(T)) ? QueryWithUserFields<T>(device, sql, param, buffered, commandTimeout, commandType)
                : device.RealConnection().Query<T>(sql, param, device.RealTransaction(), buffered, commandTimeout, commandType);

        public static T QueryFirstOrDefault<T>(this GenericDevice device, string sql, object param = null, int? commandTimeout = null)
            => typeof(UserDefinedFieldEntityBase).IsAssignableFrom(typeof(T)) ? QueryWithUserFields<T>(device, sql, param, true, commandTimeout).FirstOrDefault()
                : device.RealConnection().QueryFirstOrDefault<T>(sql, param, device.RealTransaction(), commandTimeout);

        /// <summary>An entity with user-defined fields gets them filled from the columns of the same name (109's QueryWithUserFields, which needs new()).</summary>
        private static IEnumerable<T> QueryWithUserFields<T>(GenericDevice device, string sql, object param, bool buffered, int? commandTimeout, CommandType? commandType = null)
            => (IEnumerable<T>)typeof(DapperIntegration).GetMethod(nameof(DapperIntegration.QueryWithUserFields)).MakeGenericMethod(typeof(T))
                .Invoke(null, new object[] { device.RealConnection(), sql, param, device.RealTransaction(), buffered, commandTimeout, commandType });

        public static T QuerySingleOrDefault<T>(this GenericDevice device, string sql, object param = null, int? commandTimeout = null)
            => device.RealConnection().QuerySingleOrDefault<T>(sql, param, device.RealTransaction(), commandTimeout);

        public static IEnumerable<string> QueryString(this GenericDevice device, string sql, object param = null, bool buffered = true)
            => device.RealConnection().Query<string>(sql, param, device.RealTransaction(), buffered);

        /// <summary>additionalParameters are added to the parameters taken from param (an entity's user-defined fields too; those
        /// registered for its class that it does not hold are NULL, as SqlBuilder's statements name them all).</summary>
        public static int Execute(this GenericDevice device, string sql, object param = null, Dictionary<string, object> additionalParameters = null, int? commandTimeout = null)
        {
            if (param is UserDefinedFieldEntityBase entity)
            {
                var registered = UserDefinedFieldsProvider.GetUserDefinedFields(device.RealConnection(), device.RealTransaction(), entity.UserDefinedFieldsClassName).ToDictionary(f => f.Field, f => (object)null);
                foreach (var p in additionalParameters ?? new Dictionary<string, object>()) registered[p.Key] = p.Value;
                additionalParameters = registered;
            }
            object parameters = additionalParameters == null && !(param is UserDefinedFieldEntityBase) ? param : param.GetDynamicParameters(additionalParameters);
            return device.RealConnection().Execute(sql, parameters, device.RealTransaction(), commandTimeout);
        }

        /// <summary>Dapper's form with a command type (053 runs stored procedures so); the device's transaction when none is given.</summary>
        public static int Execute(this GenericDevice device, string sql, object param, IDbTransaction transaction, int? commandTimeout, CommandType? commandType)
            => device.RealConnection().Execute(sql, param, transaction ?? device.RealTransaction(), commandTimeout, commandType);

        public static T ExecuteScalar<T>(this GenericDevice device, string sql, object param = null, int? commandTimeout = null)
            => device.RealConnection().ExecuteScalar<T>(sql, param, device.RealTransaction(), commandTimeout);

        /// <summary>The entity's user-defined fields are passed as parameters too.</summary>
        public static T ExecuteScalarWithUserFields<T>(this GenericDevice device, string sql, object entity, int? commandTimeout = null)
            => device.RealConnection().ExecuteScalar<T>(sql, entity.GetDynamicParameters(), device.RealTransaction(), commandTimeout);

        public static IDataReader ExecuteReader(this GenericDevice device, string sql, object param = null, int? commandTimeout = null)
            => device.RealConnection().ExecuteReader(sql, param, device.RealTransaction(), commandTimeout);

        /// <summary>True when the query returns a row.</summary>
        public static bool Exists(this GenericDevice device, string sql, object param = null)
        {
            using (var reader = device.ExecuteReader(sql, param))
                return reader.Read();
        }

        /// <summary>
        /// The next number of the counter <paramref name="key"/>; the counter procedure named by
        /// <paramref name="tanProcedureName"/> (null: the ERP's) hands out the numbers of the host's counters.
        /// </summary>
        public static int GetAbaTan(this GenericDevice device, short manId, string tanProcedureName, string key, int increment = 1)
            => device.GetTan(key, manId, increment);

        /// <summary>
        /// The next number of a counter, drawn on a separate connection so that it is not rolled back
        /// with the device's transaction.
        /// </summary>
        public static int GetTanClonedConnection(this GenericDevice device, short manId, string key)
        {
            using (var conn = device.ConnectionAdoNet.CloneRealConnection())
                return GenericDevice.GetTan(conn, null, key, manId);
        }
    }
}
