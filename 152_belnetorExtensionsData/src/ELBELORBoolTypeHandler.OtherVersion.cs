/*
 * Converts nullable booleans to and from 16-bit integer database values for Dapper: true is
 * written as -1, false as 0 and null as DBNull.
 */
using System;
using System.Collections.Generic;
using System.Data;

namespace belnetor.Extensions.Data
{
    class ELBELORBoolTypeHandler : global::Dapper.SqlMapper.TypeHandler<bool?>
    {
        public override void SetValue(IDbDataParameter parameter, bool? value)
        {
            parameter.DbType = DbType.Int16;
            if (!value.HasValue)
            {
                parameter.Value = DBNull.Value;
                return;
            }
            // Any nonzero integer, such as -1 or 1, parses as true and zero as false, and this
            // method never returns null.
            parameter.Value = value.GetValueOrDefault() ? -1 : 0;
        }

        public override bool? Parse(object value)
        {
            return (Convert.ToInt32(value) != 0);
        }
    }
}
