/*
 * Converts values to and from the short flag used for booleans, where -1 means true and 0 means
 * false. ToELBELORBool turns arbitrary values into that flag. ELBELORBoolTypeHandler lets Dapper
 * write bool parameters as Int16 and read any nonzero number back as true.
 */
using System;
using System.Globalization;

namespace belnetor.Data;


    public static class ELBELORBoolConverter
    {
        public static short? ToELBELORBool(object value)
        {
            if (value == null)
            {
                return null;
            }
            // Values that are not IConvertible fall through to 0.
            IConvertible convertible = value as IConvertible;
            if (convertible != null)
            {
                int result;
                switch (convertible.GetTypeCode())
                {
                    case TypeCode.Empty:
                    case TypeCode.DBNull:
                    case TypeCode.DateTime:
                        return 0;
                    case TypeCode.Boolean:
                        return Convert.ToBoolean(value) ? (short)-1 : (short)0;
                    case TypeCode.String:
                        // A string is true when it equals "true" or "wahr" ignoring case, or
                        // parses as a nonzero integer. So "5" gives -1, while "abc" and "0" give
                        // 0.
                        int.TryParse(value as string, out result);
                        String val = (string)value;
                        if (val.ToLower() == "true" || val.ToLower() == "wahr" || result != 0)
                        {
                            return (short)-1;
                        }
                        break;
                    default:
                        // Other types go through their invariant string, so 2.5 becomes "2.5",
                        // fails the integer parse and gives 0.
                        int.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), out result);
                        if (result != 0)
                        {
                            return (short)-1;
                        }
                        break;
                }
            }
            return (short)0;
        }
    }

class ELBELORBoolTypeHandler : Dapper.SqlMapper.TypeHandler<bool?>
{
    public override void SetValue(System.Data.IDbDataParameter parameter, bool? value)
    {
        parameter.DbType = System.Data.DbType.Int16;
        parameter.Value = !value.HasValue ? DBNull.Value : (object)(value.GetValueOrDefault() ? -1 : 0);
    }

    // Convert database value to your data type.
    public override bool? Parse(object value)
    {
        return Convert.ToInt32(value) != 0;
    }
}
