/*
 * Converts values to a -1/0 flag encoding. The static converter turns booleans, strings and
 * numbers into -1 for true and 0 for false. The Dapper handler writes bool? parameters as Int16
 * -1, 0 or DBNull and reads any non-zero number back as true.
 */
using System;
using System.Data;

using Dapper;

namespace belnetor.Extensions.Data
{
    public static class ELBELORBoolConverter
    {
        public static short? ToELBELORBool(object value)
        {
            // Only a null reference gives null; DBNull gives 0.
            if (value == null)
                return null;

            var convertable = value as IConvertible;
            if (convertable != null)
            {
                var returnValue = 0;

                switch (convertable.GetTypeCode())
                {
                    case TypeCode.Boolean:
                        if (Convert.ToBoolean(value))
                            return unchecked((short)-1);
                        else 
                            return unchecked((short)0);

                    case TypeCode.DBNull:
                    case TypeCode.Empty:
                    case TypeCode.DateTime:
                        return unchecked((short)0);

                    // "true" or "wahr" in any letter case, or text parsing as a non-zero int such
                    // as "5", give -1; "0", "false" and "abc" fall through to 0.
                    case TypeCode.String:
                        int.TryParse(value as string, out returnValue);
                        var val = value as string;
                        if (val.ToLower() == "true" || val.ToLower() == "wahr" || returnValue != 0)
                            return unchecked((short)-1);
                        break;
                    default:
                        // Numeric values are read through their invariant text form; any non-zero
                        // number maps to -1, anything that does not parse maps to 0.
                        decimal number;
                        if (decimal.TryParse(convertable.ToString(System.Globalization.CultureInfo.InvariantCulture),
                                System.Globalization.NumberStyles.Float,
                                System.Globalization.CultureInfo.InvariantCulture, out number) && number != 0)
                            return unchecked((short)-1);
                        break;
                }
            }
            // Reached by non-IConvertible values and by strings and numbers that did not match.
            return unchecked((short)0);
        }
    }

    internal class ELBELORBoolTypeHandler : SqlMapper.TypeHandler<bool?>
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
                parameter.Value = value.Value ? -1 : 0;
            }
        }

        public override bool? Parse(object value)
        {
            // Any non-zero value, e.g. -1 or 1, reads as true; the result is never null.
            return Convert.ToInt32(value) != 0;
        }
    }
}
