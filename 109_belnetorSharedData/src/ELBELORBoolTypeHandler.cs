/*
 * Dapper type handler that stores nullable booleans in a 16-bit integer column: true is written as
 * -1, false as 0 and null as DBNull. On read, any nonzero value becomes true, so Parse never
 * yields null.
 */
using System;
using System.Collections.Generic;
using System.Data;

namespace belnetor.Shared.Data
{
    internal class ELBELORBoolTypeHandler : Dapper.SqlMapper.TypeHandler<bool?>
    {
        public override void SetValue(IDbDataParameter parameter, bool? value)
        {
            parameter.DbType = DbType.Int16;

            if (!value.HasValue)
            {
                parameter.Value = DBNull.Value;
            }
            else
            {
                parameter.Value = value.GetValueOrDefault() ? -1 : 0;
            }
        }

        public override bool? Parse(object value)
        {
            return Convert.ToInt32(value) != 0;
        }
    }

}
