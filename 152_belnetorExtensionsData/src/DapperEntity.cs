/*
 * Base for entities whose Dapper parameters are built from their own public properties plus
 * optional caller-supplied extras.
 */
using System.Collections.Generic;
using System.Data.SqlClient;
using Dapper;

namespace belnetor.Extensions.Data
{
    public abstract class DapperEntity
    {
        /// <summary>
        /// Gets parameters as DynamicParameters
        /// </summary>
        /// <returns></returns>
        public virtual DynamicParameters GetDynamicParameters(Dictionary<string, object> additionalParameters)
        {
            var prms = new DynamicParameters(this);

            // A null dictionary gives just the entity's own properties.
            if (additionalParameters == null)
                return prms;

            foreach (var kv in additionalParameters)
                prms.Add(kv.Key, kv.Value);

            
            return prms;
        }
    }
}
