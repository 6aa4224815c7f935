/*
 * Builds Dapper parameters from the entity's own public properties, then adds any extra name-value
 * pairs; a null dictionary adds none.
 */
using Dapper;
using System.Collections.Generic;

namespace belnetor.Data;

public abstract class DapperEntity
{
    public virtual DynamicParameters GetDynamicParameters(Dictionary<string, object> additionalParameters)
    {
        var dp = new DynamicParameters(this);
        if (additionalParameters == null)
        {
            return dp;
        }
        foreach (var item in additionalParameters)
        {
            dp.Add(item.Key, item.Value);
        }
        return dp;
    }
}
